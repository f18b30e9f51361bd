Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports System.Web.Script.Services
Imports System.Data.SqlClient
Imports System.Web.Script.Serialization

Imports WsAppMobile.Clases

''' <summary>
''' The ScriptService attribute lets ASP.NET AJAX script clients call these web methods. Each public
''' method below writes its own JSON body and ends the response itself, so the framework's
''' serialization of the return value does not reach the caller.
''' </summary>
<System.Web.Script.Services.ScriptService()> _
<WebService(Namespace:="http://mobile.example/", Description:="Servicio para aplicaciones móviles", Name:="WsMobile")> _
<WebServiceBinding(ConformsTo:=WsiProfiles.BasicProfile1_1)> _
<ToolboxItem(False)> _
Public Class Documento
    Inherits System.Web.Services.WebService

    ''' <summary>
    ''' Lists the databases on a server. This is the only web method here that opens no session
    ''' through Conexion or ERP_Login, so it needs no company, user or password.
    ''' </summary>
    <WebMethod(Description:="Recibe el Nombre o IP de un SERVIDOR de Selrerio, para devolver el listado de bases de datos diponibles")> _
    Public Function GetListaBD(ByVal ServerName As String) As String
        ' Holds the serialized reply. Every branch assigns it before the jump to Salir, and Salir
        ' writes it as the whole response body.
        Dim JsonString As String
        Dim oList As List(Of Base)
        Dim mTipo As eTipoMensaje

        ' Null is checked before Trim, because Trim on Nothing throws. Code 2100 means the value
        ' is missing and 2101 means it is blank, so a client can tell the two apart. In this
        ' method the checks sit outside the Try, unlike the other methods.
        If ServerName Is Nothing Then
            nError = 2100
            JsonString = RespuestaJSON("SERVIDOR INCORRECTO", eTipoMensaje.tError, nError)
            GoTo Salir
        End If

        If ServerName.Trim = "" Then
            nError = 2101
            JsonString = RespuestaJSON("SERVIDOR INCORRECTO", eTipoMensaje.tError, nError)
            GoTo Salir
        End If

        Try
            JsonString = ""
            ' The raw ServerName goes straight to Listar_Bases. Only the blank check above trims
            ' it.
            oList = Listar_Bases(ServerName)

            ' A Nothing list is answered with whatever sError and nError hold after Listar_Bases.
            ' Code 3002 is downgraded to an information reply: Estatus "ACEPTADO", Tipo
            ' "INFORMACION" and Resultado "". Any other code gives "RECHAZADO"/"ERROR".
            If oList Is Nothing Then
                mTipo = eTipoMensaje.tError
                If nError = 3002 Then
                    mTipo = eTipoMensaje.tInformacion
                End If
                JsonString = RespuestaJSON(sError, mTipo, nError)
                GoTo Salir
            End If

            ' On success the list becomes Resultado, and the serializer emits it as a JSON array
            ' inside the reply object. Mensaje and Numero still come from sError and nError as
            ' Listar_Bases left them.
            JsonString = RespuestaJSON(sError, eTipoMensaje.tInformacion, nError, oList)

        Catch ex As Exception
            ' Any exception is reported as code 100, with the method name prefixed to the
            ' exception text.
            nError = 100
            JsonString = RespuestaJSON("GetListaBD(); " & ex.Message, eTipoMensaje.tError, nError)
        End Try

' Every path converges here, both validation failures and results.
Salir:
        ' Clear drops any output already buffered, so the body holds only this one JSON document.
        Context.Response.Clear()
        Context.Response.ContentType = "application/json"
        ' This header asks browsers to treat the body as a download named export.json.
        Context.Response.AddHeader("content-disposition", "attachment; filename=export.json")
        ' Flush sends the status and headers. ContentType and the header must therefore be set
        ' before this point, because headers cannot change once they are flushed.
        Context.Response.Flush()
        Context.Response.Write(JsonString)
        ' Response.End stops the request; in the classic ASP.NET pipeline it raises
        ' ThreadAbortException. Because of this, nothing the framework would add for the return
        ' value is appended.
        Context.Response.End()

        ' Normally never reaches the client because of Response.End above. This method returns
        ' JsonString, while the other web methods return "OK".
        Return JsonString
    End Function

    ''' <summary>
    ''' Checks a login with the server, company, user and password. The inputs are validated in that
    ''' order and the first failure wins. For example, a valid server with Empresa "  " gives nError
    ''' 2101, "EMPRESA INCORRECTA", RECHAZADO.
    ''' </summary>
    <WebMethod(Description:="Valida el inicio de sessión de un OPERADOR de ZenleLor. (10/11/2014 6:17 pm)")> _
    Public Function Login(ByVal ServerName As String, ByVal Empresa As String, ByVal Usuario As String, ByVal Password As String) As String
        Dim JsonString As String
        Dim mTipo As eTipoMensaje

        Try

            ' Starts empty so the variable is assigned even if an exception is thrown before any
            ' reply is built.
            JsonString = ""

            If ServerName Is Nothing Then
                nError = 2100
                JsonString = RespuestaJSON("SERVIDOR INCORRECTO", eTipoMensaje.tError, nError)
                GoTo Salir
            End If

            If ServerName.Trim = "" Then
                nError = 2101
                JsonString = RespuestaJSON("SERVIDOR INCORRECTO", eTipoMensaje.tError, nError)
                GoTo Salir
            End If


            If Empresa Is Nothing Then
                nError = 2100
                JsonString = RespuestaJSON("EMPRESA INCORRECTA", eTipoMensaje.tError, nError)
                GoTo Salir
            End If

            If Empresa.Trim = "" Then
                nError = 2101
                JsonString = RespuestaJSON("EMPRESA INCORRECTA", eTipoMensaje.tError, nError)
                GoTo Salir
            End If


            If Usuario Is Nothing Then
                nError = 2100
                JsonString = RespuestaJSON("USUARIO INCORRECTO", eTipoMensaje.tError, nError)
                GoTo Salir
            End If

            If Usuario.Trim = "" Then
                nError = 2101
                JsonString = RespuestaJSON("USUARIO INCORRECTO", eTipoMensaje.tError, nError)
                GoTo Salir
            End If


            ' A password made only of spaces is rejected as blank (2101), since the check trims
            ' before comparing.
            If Password Is Nothing Then
                nError = 2100
                JsonString = RespuestaJSON("PASSWORD INCORRECTO", eTipoMensaje.tError, nError)
                GoTo Salir
            End If

            If Password.Trim = "" Then
                nError = 2101
                JsonString = RespuestaJSON("PASSWORD INCORRECTO", eTipoMensaje.tError, nError)
                GoTo Salir
            End If

            'LOGIA DEL PROCESO

            If Not Conexion(ServerName, Empresa) Then
                ' Conexion failed. The reply reuses sError and nError as they stand after that
                ' call. No Cerrar_Conexion is made on this path.
                JsonString = RespuestaJSON(sError, eTipoMensaje.tError, nError)
                GoTo Salir
            End If

            ' The empty fourth argument differs from the "RPEX008" passed by the product methods.
            ' On success the reply is code 3000 "AUTORIZADO", and the connection is closed before
            ' the jump.
            If ERP_Login(Usuario, Password, Empresa, "") Then
                nError = 3000
                JsonString = RespuestaJSON("AUTORIZADO", eTipoMensaje.tInformacion, nError)
                Call Cerrar_Conexion(True)
                GoTo Salir
            End If

            ' A failed login with nError still 0 counts as a plain denial. It returns an
            ' information reply with code 3000 and "SINACCESO", so success and denial share both
            ' 3000 and ACEPTADO, and only Mensaje tells them apart. A nonzero nError gives an
            ' ERROR reply with sError.
            mTipo = eTipoMensaje.tError
            If nError = 0 Then
                mTipo = eTipoMensaje.tInformacion
                nError = 3000
                sError = "SINACCESO"
            End If

            JsonString = RespuestaJSON(sError, mTipo, nError)
            ' Closes the connection on the denial path too, after the reply is built.
            Call Cerrar_Conexion(True)

        Catch ex As SqlException
            ' SQL errors get code 101 so a client can tell them apart from other exceptions (100).
            ' Both handlers close the connection first.
            Call Cerrar_Conexion(True)
            nError = 101
            JsonString = RespuestaJSON("GetListaBD(); " & ex.Message, eTipoMensaje.tError, nError)
        Catch ex As Exception
            Call Cerrar_Conexion(True)
            nError = 100
            JsonString = RespuestaJSON("GetListaBD(); " & ex.Message, eTipoMensaje.tError, nError)
        End Try

Salir:
        Context.Response.Clear()
        Context.Response.ContentType = "application/json"
        Context.Response.AddHeader("content-disposition", "attachment; filename=export.json")
        Context.Response.Flush()
        Context.Response.Write(JsonString)
        Context.Response.End()

        ' The client receives the JSON written at Salir, not this value.
        Return "OK"
    End Function

    ''' <summary>
    ''' The flow is: validate five inputs, connect, log in with "RPEX008", search products by the
    ''' given text, close the connection, then reply.
    ''' </summary>
    <WebMethod(Description:="Recibe una frase o palabra y devuelve una lista de productos que coinciden con base en la descripción")> _
    Public Function GetListaProducto(ByVal ServerName As String, ByVal Empresa As String, ByVal Usuario As String, ByVal Password As String, ByVal Producto As String) As String
        Dim JsonString As String
        Dim oList As List(Of Producto)
        Dim mTipo As eTipoMensaje

        Try

            If ServerName Is Nothing Then
                nError = 2100
                JsonString = RespuestaJSON("SERVIDOR INCORRECTO", eTipoMensaje.tError, nError)
                GoTo Salir
            End If

            If ServerName.Trim = "" Then
                nError = 2101
                JsonString = RespuestaJSON("SERVIDOR INCORRECTO", eTipoMensaje.tError, nError)
                GoTo Salir
            End If

            If Empresa Is Nothing Then
                nError = 2100
                JsonString = RespuestaJSON("EMPRESA INCORRECTA", eTipoMensaje.tError, nError)
                GoTo Salir
            End If

            If Empresa.Trim = "" Then
                nError = 2101
                JsonString = RespuestaJSON("EMPRESA INCORRECTA", eTipoMensaje.tError, nError)
                GoTo Salir
            End If

            If Usuario Is Nothing Then
                nError = 2100
                JsonString = RespuestaJSON("USUARIO INCORRECTO", eTipoMensaje.tError, nError)
                GoTo Salir
            End If

            If Usuario.Trim = "" Then
                nError = 2101
                JsonString = RespuestaJSON("USUARIO INCORRECTO", eTipoMensaje.tError, nError)
                GoTo Salir
            End If

            If Password Is Nothing Then
                nError = 2100
                JsonString = RespuestaJSON("PASSWORD INCORRECTO", eTipoMensaje.tError, nError)
                GoTo Salir
            End If

            If Password.Trim = "" Then
                nError = 2101
                JsonString = RespuestaJSON("PASSWORD INCORRECTO", eTipoMensaje.tError, nError)
                GoTo Salir
            End If

            ' Producto goes through the same null-then-blank pair as the credentials, with codes
            ' 2100 and 2101.
            If Producto Is Nothing Then
                nError = 2100
                JsonString = RespuestaJSON("PRODUCTO INCORRECTO", eTipoMensaje.tError, nError)
                GoTo Salir
            End If

            If Producto.Trim = "" Then
                nError = 2101
                JsonString = RespuestaJSON("PRODUCTO INCORRECTO", eTipoMensaje.tError, nError)
                GoTo Salir
            End If

            'LOGIA DEL PROCESO

            If Not Conexion(ServerName, Empresa) Then
                JsonString = RespuestaJSON(sError, eTipoMensaje.tError, nError)
                GoTo Salir
            End If

            ' Unlike Login, a denial here is always reported as ERROR/RECHAZADO. Even when nError
            ' was 0, it becomes 3000 "SINACCESO" with status RECHAZADO rather than ACEPTADO.
            If Not ERP_Login(Usuario, Password, Empresa, "RPEX008") Then
                If nError = 0 Then
                    nError = 3000
                    sError = "SINACCESO"
                End If
                ' The connection is closed before the reply is built and the method jumps away, so
                ' the search never runs for a denied user.
                Call Cerrar_Conexion(True)
                JsonString = RespuestaJSON(sError, eTipoMensaje.tError, nError)
                GoTo Salir
            End If

            JsonString = ""
            ' Producto is passed as received, surrounding spaces included.
            oList = Listar_Productos(Producto)

            ' The connection is closed before the result is inspected, so it is released on both
            ' the Nothing path and the list path.
            Call Cerrar_Conexion(True)

            ' The 3002 rule is the same as in GetListaBD: that code gives an ACEPTADO/INFORMACION
            ' reply with an empty Resultado.
            If oList Is Nothing Then
                mTipo = eTipoMensaje.tError
                If nError = 3002 Then
                    mTipo = eTipoMensaje.tInformacion
                End If
                JsonString = RespuestaJSON(sError, mTipo, nError)
                GoTo Salir
            End If

            JsonString = RespuestaJSON(sError, eTipoMensaje.tInformacion, nError, oList)

        Catch ex As Exception
            ' Runs for exceptions thrown anywhere in the Try, including before Conexion was
            ' called.
            Call Cerrar_Conexion(True)
            nError = 100
            JsonString = RespuestaJSON("GetListaBD(); " & ex.Message, eTipoMensaje.tError, nError)
        End Try

Salir:
        Context.Response.Clear()
        Context.Response.ContentType = "application/json"
        Context.Response.AddHeader("content-disposition", "attachment; filename=export.json")
        Context.Response.Flush()
        Context.Response.Write(JsonString)
        Context.Response.End()

        Return "OK"
    End Function

    ''' <summary>
    ''' Same shape as GetListaProducto and the same "RPEX008" argument to ERP_Login. Here a product
    ''' key is checked and passed to Get_Disponibilidad, whose list is returned as Resultado.
    ''' </summary>
    <WebMethod(Description:="Recibe una clave de producto y devuelve datos del producto y sus existencias por cada sucursal y almacen")> _
    Public Function GetDisponibilidadProducto(ByVal ServerName As String, ByVal Empresa As String, ByVal Usuario As String, ByVal Password As String, ByVal CveProducto As String) As String
        Dim JsonString As String
        Dim oList As List(Of Disponibilidad)
        Dim mTipo As eTipoMensaje

        Try

            If ServerName Is Nothing Then
                nError = 2100
                JsonString = RespuestaJSON("SERVIDOR INCORRECTO", eTipoMensaje.tError, nError)
                GoTo Salir
            End If

            If ServerName.Trim = "" Then
                nError = 2101
                JsonString = RespuestaJSON("SERVIDOR INCORRECTO", eTipoMensaje.tError, nError)
                GoTo Salir
            End If

            If Empresa Is Nothing Then
                nError = 2100
                JsonString = RespuestaJSON("EMPRESA INCORRECTA", eTipoMensaje.tError, nError)
                GoTo Salir
            End If

            If Empresa.Trim = "" Then
                nError = 2101
                JsonString = RespuestaJSON("EMPRESA INCORRECTA", eTipoMensaje.tError, nError)
                GoTo Salir
            End If

            If Usuario Is Nothing Then
                nError = 2100
                JsonString = RespuestaJSON("USUARIO INCORRECTO", eTipoMensaje.tError, nError)
                GoTo Salir
            End If

            If Usuario.Trim = "" Then
                nError = 2101
                JsonString = RespuestaJSON("USUARIO INCORRECTO", eTipoMensaje.tError, nError)
                GoTo Salir
            End If

            If Password Is Nothing Then
                nError = 2100
                JsonString = RespuestaJSON("PASSWORD INCORRECTO", eTipoMensaje.tError, nError)
                GoTo Salir
            End If

            If Password.Trim = "" Then
                nError = 2101
                JsonString = RespuestaJSON("PASSWORD INCORRECTO", eTipoMensaje.tError, nError)
                GoTo Salir
            End If

            ' Errors on the product key are reported with the same text, "PRODUCTO INCORRECTO",
            ' that GetListaProducto uses for its search text.
            If CveProducto Is Nothing Then
                nError = 2100
                JsonString = RespuestaJSON("PRODUCTO INCORRECTO", eTipoMensaje.tError, nError)
                GoTo Salir
            End If

            If CveProducto.Trim = "" Then
                nError = 2101
                JsonString = RespuestaJSON("PRODUCTO INCORRECTO", eTipoMensaje.tError, nError)
                GoTo Salir
            End If

            'LOGIA DEL PROCESO

            If Not Conexion(ServerName, Empresa) Then
                JsonString = RespuestaJSON(sError, eTipoMensaje.tError, nError)
                GoTo Salir
            End If

            If Not ERP_Login(Usuario, Password, Empresa, "RPEX008") Then
                If nError = 0 Then
                    nError = 3000
                    sError = "SINACCESO"
                End If
                Call Cerrar_Conexion(True)
                JsonString = RespuestaJSON(sError, eTipoMensaje.tError, nError)
                GoTo Salir
            End If

            JsonString = ""
            ' CveProducto is passed untrimmed, as received.
            oList = Get_Disponibilidad(CveProducto)

            Call Cerrar_Conexion(True)

            If oList Is Nothing Then
                mTipo = eTipoMensaje.tError
                ' Code 3002 is again reported as information rather than error.
                If nError = 3002 Then
                    mTipo = eTipoMensaje.tInformacion
                End If
                JsonString = RespuestaJSON(sError, mTipo, nError)
                GoTo Salir
            End If

            JsonString = RespuestaJSON(sError, eTipoMensaje.tInformacion, nError, oList)

        Catch ex As Exception
            Call Cerrar_Conexion(True)
            nError = 100
            ' The exception text is prefixed with this method's name so the client can see where
            ' it arose.
            JsonString = RespuestaJSON("GetDisponibilidadProducto(); " & ex.Message, eTipoMensaje.tError, nError)
        End Try

Salir:
        Context.Response.Clear()
        Context.Response.ContentType = "application/json"
        Context.Response.AddHeader("content-disposition", "attachment; filename=export.json")
        Context.Response.Flush()
        Context.Response.Write(JsonString)
        Context.Response.End()

        Return "OK"
    End Function

    ''' <summary>
    ''' Only the connection and credential inputs are validated. Tabla is passed on unchecked, so
    ''' Nothing or an empty value reaches Listar_Autorizaciones as is; the method description says
    ''' empty means all tables.
    ''' </summary>
    <WebMethod(Description:="Recibe una tabla (ORDEN_COMPRA, GASTO_REGISTRO, CHEQUE o vacía para todas) y devuelve los documentos pendientes de autorizar")> _
    Public Function GetListaAutorizaciones(ByVal ServerName As String, ByVal Empresa As String, ByVal Usuario As String, ByVal Password As String, ByVal Tabla As String) As String
        Dim JsonString As String
        Dim oList As List(Of Autorizacion)
        Dim mTipo As eTipoMensaje

        Try

            If ServerName Is Nothing Then
                nError = 2100
                JsonString = RespuestaJSON("SERVIDOR INCORRECTO", eTipoMensaje.tError, nError)
                GoTo Salir
            End If

            If ServerName.Trim = "" Then
                nError = 2101
                JsonString = RespuestaJSON("SERVIDOR INCORRECTO", eTipoMensaje.tError, nError)
                GoTo Salir
            End If

            If Empresa Is Nothing Then
                nError = 2100
                JsonString = RespuestaJSON("EMPRESA INCORRECTA", eTipoMensaje.tError, nError)
                GoTo Salir
            End If

            If Empresa.Trim = "" Then
                nError = 2101
                JsonString = RespuestaJSON("EMPRESA INCORRECTA", eTipoMensaje.tError, nError)
                GoTo Salir
            End If

            If Usuario Is Nothing Then
                nError = 2100
                JsonString = RespuestaJSON("USUARIO INCORRECTO", eTipoMensaje.tError, nError)
                GoTo Salir
            End If

            If Usuario.Trim = "" Then
                nError = 2101
                JsonString = RespuestaJSON("USUARIO INCORRECTO", eTipoMensaje.tError, nError)
                GoTo Salir
            End If

            If Password Is Nothing Then
                nError = 2100
                JsonString = RespuestaJSON("PASSWORD INCORRECTO", eTipoMensaje.tError, nError)
                GoTo Salir
            End If

            If Password.Trim = "" Then
                nError = 2101
                JsonString = RespuestaJSON("PASSWORD INCORRECTO", eTipoMensaje.tError, nError)
                GoTo Salir
            End If

            'LOGIA DEL PROCESO

            If Not Conexion(ServerName, Empresa) Then
                JsonString = RespuestaJSON(sError, eTipoMensaje.tError, nError)
                GoTo Salir
            End If

            ' Listar_Autorizaciones revisa el permiso y la restricción de cada transacción (CO001, AG008, TS018)
            If Not ERP_Login(Usuario, Password, Empresa, "") Then
                If nError = 0 Then
                    nError = 3000
                    sError = "SINACCESO"
                End If
                ' A denied user gets code 3000 with RECHAZADO, and the list is never read.
                Call Cerrar_Conexion(True)
                JsonString = RespuestaJSON(sError, eTipoMensaje.tError, nError)
                GoTo Salir
            End If

            JsonString = ""
            ' The reply reuses sError and nError from Listar_Autorizaciones on both the Nothing
            ' path and the list path.
            oList = Listar_Autorizaciones(Tabla)

            Call Cerrar_Conexion(True)

            If oList Is Nothing Then
                mTipo = eTipoMensaje.tError
                ' Code 3002 is reported as information, as in the other listing methods.
                If nError = 3002 Then
                    mTipo = eTipoMensaje.tInformacion
                End If
                JsonString = RespuestaJSON(sError, mTipo, nError)
                GoTo Salir
            End If

            JsonString = RespuestaJSON(sError, eTipoMensaje.tInformacion, nError, oList)

        Catch ex As Exception
            Call Cerrar_Conexion(True)
            nError = 100
            JsonString = RespuestaJSON("GetListaAutorizaciones(); " & ex.Message, eTipoMensaje.tError, nError)
        End Try

Salir:
        Context.Response.Clear()
        Context.Response.ContentType = "application/json"
        Context.Response.AddHeader("content-disposition", "attachment; filename=export.json")
        Context.Response.Flush()
        Context.Response.Write(JsonString)
        Context.Response.End()

        Return "OK"
    End Function

    ''' <summary>
    ''' Documento is validated but Tabla is not, so Tabla reaches Autoriza exactly as sent. The
    ''' Autorizado flag picks both the action and the success message.
    ''' </summary>
    <WebMethod(Description:="Autoriza (Autorizado = true) o cancela (false) un documento pendiente de autorizar de la tabla ORDEN_COMPRA, GASTO_REGISTRO o CHEQUE")> _
    Public Function Autorizar(ByVal ServerName As String, ByVal Empresa As String, ByVal Usuario As String, ByVal Password As String, ByVal Tabla As String, ByVal Documento As String, ByVal Autorizado As Boolean) As String
        Dim JsonString As String
        Dim bAutorizo As Boolean

        Try

            If ServerName Is Nothing Then
                nError = 2100
                JsonString = RespuestaJSON("SERVIDOR INCORRECTO", eTipoMensaje.tError, nError)
                GoTo Salir
            End If

            If ServerName.Trim = "" Then
                nError = 2101
                JsonString = RespuestaJSON("SERVIDOR INCORRECTO", eTipoMensaje.tError, nError)
                GoTo Salir
            End If

            If Empresa Is Nothing Then
                nError = 2100
                JsonString = RespuestaJSON("EMPRESA INCORRECTA", eTipoMensaje.tError, nError)
                GoTo Salir
            End If

            If Empresa.Trim = "" Then
                nError = 2101
                JsonString = RespuestaJSON("EMPRESA INCORRECTA", eTipoMensaje.tError, nError)
                GoTo Salir
            End If

            If Usuario Is Nothing Then
                nError = 2100
                JsonString = RespuestaJSON("USUARIO INCORRECTO", eTipoMensaje.tError, nError)
                GoTo Salir
            End If

            If Usuario.Trim = "" Then
                nError = 2101
                JsonString = RespuestaJSON("USUARIO INCORRECTO", eTipoMensaje.tError, nError)
                GoTo Salir
            End If

            If Password Is Nothing Then
                nError = 2100
                JsonString = RespuestaJSON("PASSWORD INCORRECTO", eTipoMensaje.tError, nError)
                GoTo Salir
            End If

            If Password.Trim = "" Then
                nError = 2101
                JsonString = RespuestaJSON("PASSWORD INCORRECTO", eTipoMensaje.tError, nError)
                GoTo Salir
            End If

            ' Documento follows the same null-then-blank pair, with codes 2100 and 2101.
            If Documento Is Nothing Then
                nError = 2100
                JsonString = RespuestaJSON("DOCUMENTO INCORRECTO", eTipoMensaje.tError, nError)
                GoTo Salir
            End If

            If Documento.Trim = "" Then
                nError = 2101
                JsonString = RespuestaJSON("DOCUMENTO INCORRECTO", eTipoMensaje.tError, nError)
                GoTo Salir
            End If

            'LOGIA DEL PROCESO

            If Not Conexion(ServerName, Empresa) Then
                JsonString = RespuestaJSON(sError, eTipoMensaje.tError, nError)
                GoTo Salir
            End If

            ' Autoriza revisa el permiso y la restricción de la transacción de la tabla (CO001, AG008, TS018)
            If Not ERP_Login(Usuario, Password, Empresa, "") Then
                If nError = 0 Then
                    nError = 3000
                    sError = "SINACCESO"
                End If
                Call Cerrar_Conexion(True)
                JsonString = RespuestaJSON(sError, eTipoMensaje.tError, nError)
                GoTo Salir
            End If

            JsonString = ""
            ' Autoriza returns True on success. On False, its sError and nError become the reply.
            bAutorizo = Autoriza(Tabla, Documento, Autorizado)

            ' Closed before the outcome is checked, so every path after a successful Conexion
            ' closes the connection once.
            Call Cerrar_Conexion(True)

            ' Unlike the listing methods there is no 3002 exception here: any False result is an
            ' ERROR reply.
            If Not bAutorizo Then
                JsonString = RespuestaJSON(sError, eTipoMensaje.tError, nError)
                GoTo Salir
            End If

            nError = 3000
            ' IIf picks the message. For example, Autorizado = False with Autoriza succeeding
            ' gives Estatus "ACEPTADO", Tipo "INFORMACION", Numero 3000, Mensaje "CANCELADO".
            JsonString = RespuestaJSON(IIf(Autorizado, "AUTORIZADO", "CANCELADO"), eTipoMensaje.tInformacion, nError)

        Catch ex As Exception
            Call Cerrar_Conexion(True)
            nError = 100
            ' Any exception, including one from Autoriza, closes the connection and reports code
            ' 100.
            JsonString = RespuestaJSON("Autorizar(); " & ex.Message, eTipoMensaje.tError, nError)
        End Try

Salir:
        Context.Response.Clear()
        Context.Response.ContentType = "application/json"
        Context.Response.AddHeader("content-disposition", "attachment; filename=export.json")
        Context.Response.Flush()
        Context.Response.Write(JsonString)
        Context.Response.End()

        Return "OK"
    End Function

    ''' <summary>
    ''' The numeric values 0, 1 and 2 are what RespuestaJSON branches on. The client sees only the
    ''' text labels it derives, never these numbers.
    ''' </summary>
    Private Enum eTipoMensaje
        tError = 0
        tAdvertencia = 1
        tInformacion = 2
    End Enum

    ''' <summary>
    ''' Builds the common reply envelope with Estatus, Tipo, Numero, Mensaje and Resultado, and
    ''' serializes it with JavaScriptSerializer. For example, ("AUTORIZADO", tInformacion, 3000)
    ''' gives ACEPTADO, INFORMACION, 3000, AUTORIZADO and Resultado "".
    ''' </summary>
    Private Function RespuestaJSON(ByVal Mensaje As String, ByVal Tipo As eTipoMensaje, ByVal Numero As Long, Optional ByVal Resultado As Object = Nothing) As String
        Dim oRespuesta As oRespuesta
        Dim JsonString As String

        Try

            oRespuesta = New oRespuesta

            ' tError maps to RECHAZADO; both tAdvertencia and tInformacion map to ACEPTADO. A Tipo
            ' value outside 0 to 2 matches no case, so oRespuesta is serialized with its default
            ' field values.
            Select Case Tipo
                Case eTipoMensaje.tError
                    With oRespuesta
                        .Estatus = "RECHAZADO"
                        .Tipo = "ERROR"
                        .Numero = Numero
                        .Mensaje = Mensaje
                        ' A missing Resultado becomes an empty string, so the field is sent as ""
                        ' rather than the object's default.
                        If Resultado IsNot Nothing Then
                            .Resultado = Resultado
                        Else
                            .Resultado = ""
                        End If
                    End With

                Case eTipoMensaje.tAdvertencia
                    With oRespuesta
                        .Estatus = "ACEPTADO"
                        .Tipo = "ADVERTENCIA"
                        .Numero = Numero
                        .Mensaje = Mensaje
                        If Resultado IsNot Nothing Then
                            .Resultado = Resultado
                        Else
                            .Resultado = ""
                        End If
                    End With

                Case eTipoMensaje.tInformacion
                    With oRespuesta
                        .Estatus = "ACEPTADO"
                        .Tipo = "INFORMACION"
                        .Numero = Numero
                        .Mensaje = Mensaje
                        If Resultado IsNot Nothing Then
                            .Resultado = Resultado
                        Else
                            .Resultado = ""
                        End If
                    End With
            End Select

            ' A new serializer is made on each call, with default settings such as its
            ' MaxJsonLength limit.
            Dim js As New JavaScriptSerializer()
            JsonString = js.Serialize(oRespuesta)
            RespuestaJSON = JsonString

        Catch ex As Exception
            oRespuesta = New oRespuesta
            With oRespuesta
                .Estatus = "RECHAZADO"
                .Tipo = "ERROR"
                ' Resultado is not set in this fallback, so it is serialized with oRespuesta's
                ' default value.
                .Numero = 102
                .Mensaje = ex.Message
            End With

            Dim js As New JavaScriptSerializer()
            JsonString = js.Serialize(oRespuesta)
            ' Assigning to the function name sets the return value; the function has no Return
            ' statement.
            RespuestaJSON = JsonString

        End Try

    End Function

End Class
