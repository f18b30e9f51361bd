Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports System.Web

Imports System.Xml
Imports System.Xml.Schema

Imports Microsoft.VisualBasic
Imports Microsoft.VisualBasic.DateAndTime
Imports Microsoft.VisualBasic.FileIO
Imports Microsoft.VisualBasic.ControlChars
Imports Microsoft.VisualBasic.Strings
Imports Microsoft.VisualBasic.Interaction
Imports Microsoft.VisualBasic.Financial
Imports Microsoft.VisualBasic.Information
Imports Microsoft.VisualBasic.ErrObject
Imports Microsoft.VisualBasic.VBMath
Imports ADODB

Imports System.Text
Imports System.Data.SqlClient

Imports FARUTIL
Imports ventasPRO
Imports comprasPRO
Imports pedidosPRO
Imports remisionesPRO
Imports movPRO
Imports AutoPRO
Imports condicionventaPRO
Imports entregaPRO
Imports traspasoPRO
Imports CatalogosPro
Imports formapagoPRO
Imports callcenterPedidoPro
Imports hoteleriaPRO
Imports System.Drawing.Printing


<System.ComponentModel.ToolboxItem(False)> _
<System.Web.Services.WebService(Namespace:="http://www.evnozo.com.mx/")> _
<System.Web.Services.WebServiceBinding(ConformsTo:=WsiProfiles.BasicProfile1_1)> _
Partial Public Class Documento
    Inherits System.Web.Services.WebService

    ''' <summary>
    ''' Late-bound object created by Conexion through CreateObject. Every database step goes through
    ''' its Conexion property, an ADO connection that Conexion checks is in state 1. It also carries
    ''' BaseActual, OperadorActual, PasswordActual and SessionID for the call. It is Nothing until
    ''' Conexion succeeds, so any method that touches it must run after Conexion, and LogOut sets it
    ''' back to Nothing.
    ''' </summary>
    Dim oVariables As Object
    ''' <summary>
    ''' Late-bound helper object created as the last step of Conexion. It supplies the server date,
    ''' date formatting, consecutive keys, exchange rates and call-center logging, and exposes an
    ''' Error text that callers read when a key comes back empty.
    ''' </summary>
    Dim oFunciones As Object
    ''' <summary>
    ''' Parsed request, reloaded with LoadXml by each entry point before the root Documento node is
    ''' read.
    ''' </summary>
    Dim oXml As XmlDocument

    ''' <summary>
    ''' Has two meanings: failure text from a helper, or, on success, the message or XML payload
    ''' that the entry point passes to Respuesta as the Mensaje text. Helpers such as Producto,
    ''' CancelaPedido and GetDatosCrm overwrite it on success too, so read it right after the call
    ''' that set it.
    ''' </summary>
    Dim sError As String
    ''' <summary>
    ''' Error number that reaches the Numero attribute only when a caller passes it to Respuesta. 1
    ''' marks an unexpected exception, the 6xx values mark validation or lookup failures, and calls
    ''' that omit it report Numero 0.
    ''' </summary>
    Dim nError As Long
    ''' <summary>
    ''' Shared buffer for statement text. Every method that runs SQL clears or overwrites it before
    ''' building its statement, so no text carries over from one statement to the next.
    ''' </summary>
    Dim SQL As String
    ''' <summary>
    ''' Picks the kind of successful answer where a caller checks it: True gives an INFORMACION
    ''' message and False an ADVERTENCIA, both with status ACEPTADO. GetDatosCrm sets it.
    ''' </summary>
    Dim bFirmado As Boolean
    Dim CerrarPedido As Boolean

    ''' <summary>
    ''' Text that Respuesta copies into the Comprobante element of every envelope. RecibeDocumento
    ''' and MonederoControl clear it before processing.
    ''' </summary>
    Dim sComprobante As String
    ''' <summary>
    ''' Progress trail, appended after each completed step in RecibeDocumento, Conexion and
    ''' GetAutoClave. It is added to the error text so a failure shows how far the call got.
    ''' </summary>
    Dim sLog As String
    ''' <summary>
    ''' Checkpoint of the last step reached. Whole numbers mark the branches of RecibeDocumento,
    ''' values such as 6.03 mark sub-steps inside Conexion, and 20.x values mark sub-steps inside
    ''' Fuel_Control_Carga. The catch blocks print it with CStr.
    ''' </summary>
    Dim Paso As Single

    ''' <summary>
    ''' Main entry point. It takes an XML string whose root is Documento, with the attributes
    ''' Usuario, Password, Tipo and an optional Empresa. It opens the connection, logs in and hands
    ''' the root node to the handler chosen by Tipo. Every outcome, including exceptions, comes back
    ''' as a Respuesta envelope.
    ''' </summary>
    <WebMethod(Description:="Recibe documentos para almacenarlos (17/11/2015)")> _
    Public Function RecibeDocumento(ByVal DOCUMENTO As String) As String

        Try
            ' Both trace values are reset so the log and the step number in any error text refer
            ' only to this call.
            sLog = ""
            Paso = 0

            ' A missing argument and a blank one both give error 602 before any parsing. Only this
            ' entry point tests for Nothing; the others call Trim directly, so there a Nothing
            ' argument throws and is reported with number 1.
            If DOCUMENTO Is Nothing Then
                nError = 602
                Return Respuesta("NO SE ENVIO UN DOCUMENTO", eTipoMensaje.tError, nError)
            Else
                If Trim(DOCUMENTO) = "" Then
                    nError = 602
                    Return Respuesta("DEBE ENVIAR UN DOCUMENTO EN FORMATO XML", eTipoMensaje.tError, nError)
                End If
            End If

            'VALIDAMOS QUE EL DOCUMENTO SEA UN XML 
            sLog = sLog & "Valida documento OK" & vbCrLf
            Paso = 1
            oXml = New XmlDocument
            ' Escapes every ampersand that does not already begin an entity reference. Loose text
            ' such as A&B becomes A&amp;B, while &lt;, &amp;, &#38; and &#x26; stay unchanged.
            ' Without this, LoadXml rejects the document. The other entry points load their text
            ' unchanged.
            DOCUMENTO = RegularExpressions.Regex.Replace(DOCUMENTO, "&(?!(amp|lt|gt|quot|apos|#[0-9]+|#x[0-9a-fA-F]+);)", "&amp;")
            oXml.LoadXml(DOCUMENTO)
            sLog = sLog & "Carga el XML OK" & vbCrLf
            Paso = 2

            'OBTENEMOS EL NODO DOCUMENTO
            Dim oDocumento As XmlNode
            ' The root element must be named Documento. If it is not, oDocumento is Nothing, the
            ' next line throws, and the catch reports Paso 2.
            oDocumento = oXml.SelectSingleNode("Documento")
            Dim Attr As XmlAttributeCollection
            Attr = oDocumento.Attributes
            sLog = sLog & "Selecciona propiedades del XML OK" & vbCrLf
            Paso = 3

            Dim sUsuario As String
            Dim sPassword As String
            Dim sEmpresa As String
            Dim sTipo As String

            'OBTENEMOS USUARIO Y PASSWORD 
            sUsuario = Attr("Usuario").Value
            ' Usuario, Password and, further down, Tipo are required attributes. A missing one is
            ' Nothing, so reading Value throws into the catch, which reports the Paso reached.
            sPassword = Attr("Password").Value
            sLog = sLog & "Recupera usuario y password  OK" & vbCrLf
            Paso = 4

            'OBTENEMOS LA EMPRESA DONDE SE PROCESARA EL DOCUMENTO
            sEmpresa = ""
            ' Empresa is optional, and the literal placeholder {EMPRESA} counts as absent. An
            ' empty value makes Conexion fall back to the database named in the
            ' GEN_DATABASE_APP_WEBSERVICE setting.
            If Attr.GetNamedItem("Empresa") IsNot Nothing Then
                sEmpresa = Attr("Empresa").Value
                If sEmpresa = "{EMPRESA}" Then sEmpresa = ""
            End If
            sLog = sLog & "Valida nodo Empresa OK" & vbCrLf
            Paso = 5

            'OBTENEMOS EL TIPO DE DOCUMENTO 
            sTipo = Attr("Tipo").Value
            sComprobante = ""        'LIMPIAMOS LA VARIABLE DE COMPROBANTE
            sLog = sLog & "Obtiene tipo de documento OK" & vbCrLf
            Paso = 6

            'ABRIMOS UNA CONEXION
            If Not Conexion(sEmpresa) Then Return Respuesta(sError, eTipoMensaje.tError)
            Paso = 7

            'SI EL DOCUMENTO TRAE EL USUARIO PLOMADO LO CAMBIAMOS
            If Trim(sUsuario) <> "" Then oVariables.OperadorActual = sUsuario

            'PROCESAMOS EL DOCUMENTO
            Select Case sTipo.ToUpper
                ' Every case except the unknown-type branch calls LogIn first, and only after
                ' Conexion. LogIn needs the connection, and it replaces OperadorActual with the
                ' upper-cased user name, which Producto and the call-center updates then stamp on
                ' their rows. The labels are matched against the upper-cased Tipo, so factura and
                ' Factura both land here.
                Case "FACTURA"
                    If Not LogIn(sUsuario, sPassword) Then Return Respuesta(sError, eTipoMensaje.tError)
                    Paso = 8

                    'PROCESAMOS LA FACTURA
                    If Not Facturar(oDocumento) Then
                        ' Facturar leaves its reason in sError. On success, bFirmado decides
                        ' between INFORMACION and ADVERTENCIA, so this is the one case here where
                        ' a successful result can come back as a warning.
                        sError = Respuesta(sError, eTipoMensaje.tError)
                        Return sError
                    Else
                        If bFirmado Then
                            sError = Respuesta(sError, eTipoMensaje.tInformacion)
                        Else
                            sError = Respuesta(sError, eTipoMensaje.tAdvertencia)
                        End If
                        Return sError
                    End If

                ' This case and the ones after it follow the same pattern: the handler returns a
                ' Boolean and leaves either the failure reason or the success message in sError,
                ' which becomes the Mensaje text. Paso records which branch was entered.
                Case "ORDEN-COMPRA"
                    If Not LogIn(sUsuario, sPassword) Then Return Respuesta(sError, eTipoMensaje.tError)
                    Paso = 9
                    If Not OrdenCompra(oDocumento) Then
                        sError = Respuesta(sError, eTipoMensaje.tError)
                        Return sError
                    Else
                        sError = Respuesta(sError, eTipoMensaje.tInformacion)
                        Return sError
                    End If

                Case "PEDIDO"
                    If Not LogIn(sUsuario, sPassword) Then Return Respuesta(sError, eTipoMensaje.tError)
                    Paso = 10
                    If Not Pedido(oDocumento) Then
                        sError = Respuesta(sError, eTipoMensaje.tError)
                        Return sError
                    Else
                        sError = Respuesta(sError, eTipoMensaje.tInformacion)
                        Return sError
                    End If

                Case "FACTURA-PEDIDO"
                    If Not LogIn(sUsuario, sPassword) Then Return Respuesta(sError, eTipoMensaje.tError)
                    Paso = 11
                    If Not FacturarPedido(oDocumento) Then
                        sError = Respuesta(sError, eTipoMensaje.tError)
                        Return sError
                    Else
                        sError = Respuesta(sError, eTipoMensaje.tInformacion)
                        Return sError
                    End If

                Case "CLIENTE"
                    If Not LogIn(sUsuario, sPassword) Then Return Respuesta(sError, eTipoMensaje.tError)
                    Paso = 12
                    If Not Cliente(oDocumento) Then
                        sError = Respuesta(sError, eTipoMensaje.tError)
                        Return sError
                    Else
                        sError = Respuesta(sError, eTipoMensaje.tInformacion)
                        Return sError
                    End If

                Case "PRODUCTO"
                    If Not LogIn(sUsuario, sPassword) Then Return Respuesta(sError, eTipoMensaje.tError)
                    Paso = 13
                    If Not Producto(oDocumento) Then
                        sError = Respuesta(sError, eTipoMensaje.tError)
                        Return sError
                    Else
                        sError = Respuesta(sError, eTipoMensaje.tInformacion)
                        Return sError
                    End If

                Case "VENTA"
                    If Not LogIn(sUsuario, sPassword) Then Return Respuesta(sError, eTipoMensaje.tError)
                    Paso = 14
                    If Not GenerarVenta(oDocumento) Then
                        sError = Respuesta(sError, eTipoMensaje.tError)
                        Return sError
                    Else
                        sError = Respuesta(sError, eTipoMensaje.tInformacion)
                        Return sError
                    End If

                Case "TRASPASO"
                    If Not LogIn(sUsuario, sPassword) Then Return Respuesta(sError, eTipoMensaje.tError)
                    Paso = 15
                    If Not Traspaso(oDocumento) Then
                        sError = Respuesta(sError, eTipoMensaje.tError)
                        Return sError
                    Else
                        sError = Respuesta(sError, eTipoMensaje.tInformacion)
                        Return sError
                    End If

                Case "TRASPASO-SERIE"
                    If Not LogIn(sUsuario, sPassword) Then Return Respuesta(sError, eTipoMensaje.tError)
                    Paso = 16
                    If Not Traspaso_Serie(oDocumento) Then
                        sError = Respuesta(sError, eTipoMensaje.tError)
                        Return sError
                    Else
                        sError = Respuesta(sError, eTipoMensaje.tInformacion)
                        Return sError
                    End If

                Case "MOVIMIENTO-SERIE"
                    If Not LogIn(sUsuario, sPassword) Then Return Respuesta(sError, eTipoMensaje.tError)
                    Paso = 17
                    If Not Movimiento_Serie(oDocumento) Then
                        ' Here, and in the call-center, reservation and cancellation branches
                        ' below, nError is passed on, so the handler's number reaches the Numero
                        ' attribute. The earlier branches report 0 on failure.
                        sError = Respuesta(sError, eTipoMensaje.tError, nError)
                        Return sError
                    Else
                        sError = Respuesta(sError, eTipoMensaje.tInformacion)
                        Return sError
                    End If

                ' Checks the credentials only. Once LogIn succeeds, a fixed INFORMACION message is
                ' returned and no document content is processed.
                Case "LOGIN-CLIENTE"
                    If Not LogIn(sUsuario, sPassword) Then Return Respuesta(sError, eTipoMensaje.tError)
                    sError = Respuesta("USUARIO CORRECTO", eTipoMensaje.tInformacion)
                    Return sError

                Case "CALL_CENTER_PEDIDO"
                    If Not LogIn(sUsuario, sPassword) Then Return Respuesta(sError, eTipoMensaje.tError)
                    Paso = 18
                    If Not Call_Center_Pedido(oDocumento) Then
                        sError = Respuesta(sError, eTipoMensaje.tError, nError)
                        Return sError
                    Else
                        sError = Respuesta(sError, eTipoMensaje.tInformacion)
                        Return sError
                    End If

                ' This branch sets no Paso, so an exception raised inside it still shows the 7 set
                ' after Conexion. The same holds for the two hotel branches below.
                Case "ACTUALIZA_ORIGEN_CALL_CENTER"
                    If Not LogIn(sUsuario, sPassword) Then Return Respuesta(sError, eTipoMensaje.tError)
                    If Not Actualiza_Call_Center_Pedido_Origen(oDocumento) Then
                        sError = Respuesta(sError, eTipoMensaje.tError, nError)
                        Return sError
                    Else
                        sError = Respuesta(sError, eTipoMensaje.tInformacion)
                        Return sError
                    End If

                Case "RESERVACION"
                    If Not LogIn(sUsuario, sPassword) Then Return Respuesta(sError, eTipoMensaje.tError)
                    If Not Reservar_Habitacion(oDocumento) Then
                        sError = Respuesta(sError, eTipoMensaje.tError, nError)
                        Return sError
                    Else
                        sError = Respuesta(sError, eTipoMensaje.tInformacion)
                        Return sError
                    End If

                Case "DISPONIBILIDAD-HABITACION"
                    If Not LogIn(sUsuario, sPassword) Then Return Respuesta(sError, eTipoMensaje.tError)
                    ' Get_Disponibilidad_Habitacion returns text in both outcomes and signals
                    ' failure only by filling sError. That is why sError is cleared first and
                    ' tested afterwards. A search that finds no free room is not a failure and
                    ' still comes back as INFORMACION with its own notice.
                    sError = ""
                    Dim xRetorno As String = Get_Disponibilidad_Habitacion(oDocumento)
                    If sError <> "" Then Return Respuesta(sError, eTipoMensaje.tError)
                    sError = Respuesta(xRetorno, eTipoMensaje.tInformacion)
                    Return sError

                Case "FUEL-CONTROL"
                    If Not LogIn(sUsuario, sPassword) Then Return Respuesta(sError, eTipoMensaje.tError)
                    Paso = 20
                    ' Fuel_Control_Carga returns True without a message of its own, so a fixed OK
                    ' is sent. On failure, the Paso reached (20.x) and the log are placed before
                    ' the exception text to show which attribute or insert failed.
                    If Fuel_Control_Carga(oDocumento) Then
                        sError = Respuesta("OK", eTipoMensaje.tInformacion)
                        Return sError
                    Else
                        sError = Respuesta("PASO: " & Paso & " Log: " & sLog & sError, eTipoMensaje.tError)
                        Return sError
                    End If

                Case Else
                    ' An unknown Tipo is reported without logging in, after the connection has
                    ' already been opened.
                    sError = Respuesta("NO SE RECONOCE EL TIPO DE DOCUMENTO " & sTipo.ToUpper, eTipoMensaje.tError)
                    Return sError
            End Select
        Catch ex As System.Exception
            ' Catches everything above, including malformed XML and missing attributes or nodes.
            ' The text names this method with the last Paso, followed by the exception message and
            ' the log, always under number 1.
            nError = 1
            sError = Respuesta("RecibeDocumento(" & CStr(Paso) & ");" & vbCrLf & ex.Message & vbCrLf & "LOG: " & sLog, eTipoMensaje.tError, nError)
            Return sError
        End Try


    End Function

    
    ''' <summary>
    ''' Cancellation entry point. It uses the same Documento envelope as RecibeDocumento, but checks
    ''' the credentials once before dispatch. Tipo then picks between the pedido, call-center pedido
    ''' and comanda cancellations.
    ''' </summary>
    <WebMethod(Description:="Recibe documentos para cancelarlos")> _
    Public Function CancelaDocumento(ByVal DOCUMENTO As String) As String

        Try
            ' Trim on a Nothing argument throws, and the catch reports it as number 1 rather than
            ' 602.
            If DOCUMENTO.Trim() = "" Then
                nError = 602
                Return Respuesta("DEBE ENVIAR UN DOCUMENTO EN FORMATO XML", eTipoMensaje.tError, nError)
            End If

            'VALIDAMOS QUE EL DOCUMENTO SEA UN XML 
            oXml = New XmlDocument
            ' Loose ampersands are not escaped here, so a document containing one fails in LoadXml
            ' and is reported by the catch.
            oXml.LoadXml(DOCUMENTO)

            'OBTENEMOS EL NODO DOCUMENTO
            Dim oDocumento As XmlNode
            oDocumento = oXml.SelectSingleNode("Documento")
            Dim Attr As XmlAttributeCollection
            Attr = oDocumento.Attributes

            Dim sUsuario As String
            Dim sPassword As String
            Dim sEmpresa As String
            Dim sTipo As String

            sUsuario = Attr("Usuario").Value
            sPassword = Attr("Password").Value
            sTipo = Attr("Tipo").Value

            sEmpresa = ""
            If Attr.GetNamedItem("Empresa") IsNot Nothing Then
                sEmpresa = Attr("Empresa").Value
                If sEmpresa = "{EMPRESA}" Then sEmpresa = ""
            End If

            'ABRIMOS UNA CONEXION
            If Not Conexion(sEmpresa) Then Return Respuesta(sError, eTipoMensaje.tError)
            ' Conexion must succeed before LogIn, because LogIn queries through
            ' oVariables.conexion.
            If Not LogIn(sUsuario, sPassword) Then Return Respuesta(sError, eTipoMensaje.tError)

            'PROCESAMOS EL DOCUMENTO
            Select Case sTipo.ToUpper
                Case "PEDIDO"
                    ' CancelaPedido also returns True when the pedido is missing or already
                    ' canceled, so those cases arrive as ACEPTADO with the explanatory text.
                    If Not CancelaPedido(oDocumento) Then
                        sError = Respuesta(sError, eTipoMensaje.tError, nError)
                        Return sError
                    Else
                        sError = Respuesta(sError, eTipoMensaje.tInformacion)
                        Return sError
                    End If

                Case "CALL_CENTER_PEDIDO"
                    If Not Cancela_Call_Center_Pedido(oDocumento) Then
                        sError = Respuesta(sError, eTipoMensaje.tError, nError)
                        Return sError
                    Else
                        sError = Respuesta(sError, eTipoMensaje.tInformacion)
                        Return sError
                    End If

                Case "CALL_CENTER_PEDIDO_COMANDA"
                    If Not Cancela_Call_Center_Pedido_Comanda(oDocumento) Then
                        sError = Respuesta(sError, eTipoMensaje.tError, nError)
                        Return sError
                    Else
                        sError = Respuesta(sError, eTipoMensaje.tInformacion)
                        Return sError
                    End If

                Case Else
                    nError = 603 'DOCUMENTO NO DEFINIDO
                    sError = Respuesta("NO SE RECONOCE EL TIPO DE DOCUMENTO " & sTipo.ToUpper, eTipoMensaje.tError)
                    Return sError
            End Select
        Catch ex As System.Exception
            ' Any exception, including malformed XML or a missing attribute, ends here with number
            ' 1 and only the exception message.
            nError = 1
            sError = Respuesta(ex.Message, eTipoMensaje.tError, nError)
            Return sError
        End Try

    End Function

    ''' <summary>
    ''' Wallet operations. Tipo selects a balance query, a movement, a cancellation by document or
    ''' by movement id, or a client assignment. No Empresa is read, so the connection always uses
    ''' the configured default database.
    ''' </summary>
    <WebMethod(Description:="Ejecuta operaciones con los monederos")> _
    Public Function MonederoControl(ByVal DOCUMENTO As String) As String

        Try

            If DOCUMENTO.Trim() = "" Then
                nError = 602
                Return Respuesta("DEBE ENVIAR UNA INSTRUCCION EN FORMATO XML", eTipoMensaje.tError, nError)
            End If

            'VALIDAMOS QUE EL DOCUMENTO SEA UN XML 
            oXml = New XmlDocument
            oXml.LoadXml(DOCUMENTO)

            'OBTENEMOS EL NODO DOCUMENTO
            Dim oDocumento As XmlNode
            Dim oMonedero As formapagoPRO.monedero
            oDocumento = oXml.SelectSingleNode("Documento")
            Dim Attr As XmlAttributeCollection
            Attr = oDocumento.Attributes

            Dim sUsuario As String
            Dim sPassword As String
            Dim sTipo As String
            Dim sCliente As String
            Dim sMonedero As String
            Dim iId As String
            Dim sReferencia As String
            Dim sTablaMovimiento As String
            Dim Importe As Decimal

            sUsuario = Attr("Usuario").Value
            sPassword = Attr("Password").Value
            sTipo = Attr("Tipo").Value
            sComprobante = ""        'LIMPIAMOS LA VARIABLE DE COMPROBANTE

            'ABRIMOS UNA CONEXION
            If Not Conexion() Then Return Respuesta(sError, eTipoMensaje.tError)
            If Not LogIn(sUsuario, sPassword) Then Return Respuesta(sError, eTipoMensaje.tError)

            'SI EL DOCUMENTO TRAE EL USUARIO PLOMADO LO CAMBIAMOS
            If Trim(sUsuario) <> "" Then oVariables.OperadorActual = sUsuario

            'PROCESAMOS EL DOCUMENTO
            Select Case sTipo.ToUpper

                ' The lookups in these cases read child elements of Documento, not attributes. A
                ' missing Monedero element makes InnerText throw and is reported with number 1,
                ' while an empty one gives 601.
                Case "MONEDERO-SALDO"
                    sMonedero = oDocumento.SelectSingleNode("Monedero").InnerText
                    If Trim(sMonedero) = "" Then
                        nError = 601
                        Return Respuesta("DEBE ESPECIFICAR EL MONEDERO", eTipoMensaje.tError, nError)
                    End If

                    oMonedero = New formapagoPRO.monedero
                    ' Importe is a Decimal turned into text with CStr, so the balance travels as
                    ' the Mensaje text of an INFORMACION envelope.
                    Importe = oMonedero.Get_Saldo_Monedero_WS(sMonedero)
                    oMonedero = Nothing
                    Return Respuesta(CStr(Importe), eTipoMensaje.tInformacion)

                Case "MONEDERO-MOVIMIENTO"
                    sMonedero = oDocumento.SelectSingleNode("Monedero").InnerText
                    If Trim(sMonedero) = "" Then
                        nError = 601
                        Return Respuesta("DEBE ESPECIFICAR EL MONEDERO", eTipoMensaje.tError, nError)
                    End If

                    ' The check above only guards entry. Monedero_Movimiento reads the element
                    ' again together with the other fields and runs its own transaction.
                    If Not Monedero_Movimiento(oDocumento) Then
                        sError = Respuesta(sError, eTipoMensaje.tError, nError)
                        Return sError
                    Else
                        sError = Respuesta(sError, eTipoMensaje.tInformacion)
                        Return sError
                    End If

                Case "MONEDERO-CANCELAR-PAGO-DOCUMENTO"
                    ' The reference comes from a nested Documento element inside the root
                    ' Documento. Both Tabla and that element must exist, and both must be
                    ' non-blank, or the answer is error 626.
                    sTablaMovimiento = oDocumento.SelectSingleNode("Tabla").InnerText
                    sReferencia = oDocumento.SelectSingleNode("Documento").InnerText

                    If Trim(sTablaMovimiento) = "" Or Trim(sReferencia) = "" Then
                        nError = 626
                        Return Respuesta("DEBE ESPECIFICAR UNA TABLA Y UN DOCUMENTO", eTipoMensaje.tError, nError)
                    End If

                    oMonedero = New formapagoPRO.monedero
                    If Not oMonedero.Cancelar_Pago_Documento_WS(sTablaMovimiento, sReferencia) Then
                        ' On failure, the wallet component's own number and text are passed
                        ' through unchanged.
                        nError = oMonedero.NumeroError
                        Return Respuesta(oMonedero.Error, eTipoMensaje.tError, nError)
                    Else
                        Return Respuesta("EL PAGO FUE CANCELADO CORRECTAMENTE", eTipoMensaje.tInformacion)
                    End If

                Case "MONEDERO-CANCELAR-PAGO"
                    sMonedero = oDocumento.SelectSingleNode("Monedero").InnerText
                    ' Monedero and Id are both read before either is checked, so both elements
                    ' must exist. A blank Monedero gives 601 and a blank Id gives 627.
                    iId = oDocumento.SelectSingleNode("Id").InnerText
                    If Trim(sMonedero) = "" Then
                        nError = 601
                        Return Respuesta("DEBE ESPECIFICAR EL MONEDERO", eTipoMensaje.tError, nError)
                    End If

                    If Trim(iId) = "" Then
                        nError = 627
                        Return Respuesta("DEBE ESPECIFICAR UN ID DE MOVIMIENTO", eTipoMensaje.tError, nError)
                    End If

                    oMonedero = New formapagoPRO.monedero
                    If Not oMonedero.Cancelar_Pago_WS(sMonedero, iId) Then
                        nError = oMonedero.NumeroError
                        Return Respuesta(oMonedero.Error, eTipoMensaje.tError, nError)
                    Else
                        Return Respuesta("EL PAGO FUE CANCELADO CORRECTAMENTE", eTipoMensaje.tInformacion)
                    End If

                Case "MONEDERO-ASIGNAR-CLIENTE"
                    sMonedero = oDocumento.SelectSingleNode("Monedero").InnerText
                    ' A blank wallet and a blank client share the number 601 and differ only in
                    ' the message text.
                    sCliente = oDocumento.SelectSingleNode("Cliente").InnerText
                    If Trim(sMonedero) = "" Then
                        nError = 601
                        Return Respuesta("DEBE ESPECIFICAR EL MONEDERO", eTipoMensaje.tError, nError)
                    End If

                    If Trim(sCliente) = "" Then
                        nError = 601
                        Return Respuesta("DEBE ESPECIFICAR EL CLIENTE", eTipoMensaje.tError, nError)
                    End If

                    oMonedero = New formapagoPRO.monedero
                    If Not oMonedero.AsignarCliente_WS(sMonedero, sCliente) Then
                        nError = oMonedero.NumeroError
                        Return Respuesta(oMonedero.Error, eTipoMensaje.tError, nError)
                    Else
                        Return Respuesta("EL CLIENTE FUE ASIGNADO CORRECTAMENTE", eTipoMensaje.tInformacion)
                    End If

                Case Else
                    sError = Respuesta("NO SE RECONOCE EL TIPO DE DOCUMENTO " & sTipo.ToUpper, eTipoMensaje.tError)
                    Return sError
            End Select
        Catch ex As Exception
            ' The message is prefixed with the method name so it can be told apart from other
            ' entry points in a log.
            nError = 1
            sError = Respuesta("MonederoControl();" & vbCrLf & ex.Message, eTipoMensaje.tError, nError)
            Return sError
        End Try

    End Function

    ''' <summary>
    ''' Returns the next key for the catalogue named in the Catalogo attribute, obtained from
    ''' oFunciones.GetDBKey with an empty first argument. The key becomes the Mensaje of an
    ''' INFORMACION envelope.
    ''' </summary>
    <WebMethod(Description:="Obtiene consecutivo de documentos en el servidor principal")> _
    Public Function ObtieneConsecutivo(ByVal DOCUMENTO As String) As String

        Try
            If DOCUMENTO.Trim() = "" Then
                nError = 602
                Return Respuesta("DEBE ENVIAR UN DOCUMENTO EN FORMATO XML", eTipoMensaje.tError, nError)
            End If

            'VALIDAMOS QUE EL DOCUMENTO SEA UN XML 
            oXml = New XmlDocument
            oXml.LoadXml(DOCUMENTO)

            'OBTENEMOS EL NODO DOCUMENTO
            Dim oDocumento As XmlNode
            oDocumento = oXml.SelectSingleNode("Documento")
            Dim Attr As XmlAttributeCollection
            Attr = oDocumento.Attributes

            Dim sUsuario As String
            Dim sPassword As String
            Dim sCatalogo As String

            sUsuario = Attr("Usuario").Value
            sPassword = Attr("Password").Value
            ' The name is upper-cased before the blank check. A missing Catalogo attribute throws
            ' here instead of giving 604.
            sCatalogo = Attr("Catalogo").Value.ToUpper()

            If Trim(sCatalogo) = "" Then
                nError = 604
                Return Respuesta("DEBE ENVIAR EL NOMBRE DEL CATALOGO", eTipoMensaje.tError, nError)
            End If

            'ABRIMOS UNA CONEXION
            If Not Conexion() Then Return Respuesta(sError, eTipoMensaje.tError)
            If Not LogIn(sUsuario, sPassword) Then Return Respuesta(sError, eTipoMensaje.tError)

            Dim xConsecutivo As String
            xConsecutivo = oFunciones.GetDBKey("", sCatalogo).ToString
            ' An empty key means GetDBKey failed, and its Error text is appended under error 605.
            If xConsecutivo = "" Then
                nError = 605
                Return Respuesta("IMPOSIBLE OBTENER CONSECUTIVO" & vbCrLf & oFunciones.Error, eTipoMensaje.tError, nError)
            Else
                Return Respuesta(xConsecutivo, eTipoMensaje.tInformacion)
            End If
            
        Catch ex As System.Exception
            nError = 1
            sError = Respuesta(ex.Message, eTipoMensaje.tError, nError)
            Return sError
        End Try

    End Function

    ''' <summary>
    ''' Same flow as ObtieneConsecutivo, except that it also needs a Clave attribute, upper-cases
    ''' both values and asks oFunciones.Get_AutoClave for the key. Only Catalogo is checked for
    ''' blank; Clave may be empty.
    ''' </summary>
    <WebMethod(Description:="Obtiene consecutivo de catalogos en servidor principal")> _
    Public Function GetAutoClave(ByVal DOCUMENTO As String) As String

        Try

            If DOCUMENTO.Trim() = "" Then
                nError = 602
                Return Respuesta("DEBE ENVIAR UN DOCUMENTO EN FORMATO XML", eTipoMensaje.tError, nError)
            End If

            'VALIDAMOS QUE EL DOCUMENTO SEA UN XML 
            oXml = New XmlDocument
            oXml.LoadXml(DOCUMENTO)

            'OBTENEMOS EL NODO DOCUMENTO
            Dim oDocumento As XmlNode
            oDocumento = oXml.SelectSingleNode("Documento")
            Dim Attr As XmlAttributeCollection
            Attr = oDocumento.Attributes

            Dim sUsuario As String
            Dim sPassword As String
            Dim sCatalogo As String
            Dim sClave As String

            sUsuario = Attr("Usuario").Value
            sPassword = Attr("Password").Value
            sCatalogo = Attr("Catalogo").Value.ToUpper
            sClave = Attr("Clave").Value.ToUpper

            If Trim(sCatalogo) = "" Then
                nError = 604
                Return Respuesta("DEBE ENVIAR EL NOMBRE DEL CATALOGO", eTipoMensaje.tError, nError)
            End If

            'ABRIMOS UNA CONEXION
            If Not Conexion() Then Return Respuesta(sError, eTipoMensaje.tError)
            If Not LogIn(sUsuario, sPassword) Then Return Respuesta(sError, eTipoMensaje.tError)
            ' The log line is added only after login, so together with the message it shows
            ' whether a failure happened before or after the connection.
            sLog += "Conexion OK" & vbCrLf

            Dim xConsecutivo As String
            xConsecutivo = oFunciones.Get_AutoClave(sCatalogo, sClave).ToString
            If xConsecutivo = "" Then
                nError = 605
                Return Respuesta("IMPOSIBLE OBTENER CONSECUTIVO" & vbCrLf & oFunciones.Error, eTipoMensaje.tError, nError)
            Else
                Return Respuesta(xConsecutivo, eTipoMensaje.tInformacion)
            End If

        Catch ex As System.Exception
            nError = 1
            ' The log is attached to the exception text, so the message shows whether the
            ' connection step was reached.
            sError = Respuesta(ex.Message & vbCrLf & "LOG: " & sLog, eTipoMensaje.tError, nError)
            Return sError
        End Try

    End Function

    ''' <summary>
    ''' Validates Formato and Parametros and the credentials, then returns the sComprobante field as
    ''' it stands, without a Respuesta envelope. Only the failure paths produce envelopes.
    ''' </summary>
    <WebMethod(Description:="Obtiene formato de impresion")> _
    Public Function GetFormato(ByVal DOCUMENTO As String) As String

        Try

            ' sError is cleared so that a connection failure reports only this call's reason.
            sError = ""
            If DOCUMENTO.Trim() = "" Then
                nError = 602
                Return Respuesta("DEBE ENVIAR UN DOCUMENTO EN FORMATO XML", eTipoMensaje.tError)
            End If

            'VALIDAMOS QUE EL DOCUMENTO SEA UN XML 
            oXml = New XmlDocument
            oXml.LoadXml(DOCUMENTO)

            'OBTENEMOS EL NODO DOCUMENTO
            Dim oDocumento As XmlNode
            oDocumento = oXml.SelectSingleNode("Documento")
            Dim Attr As XmlAttributeCollection
            Attr = oDocumento.Attributes

            Dim sUsuario As String
            Dim sPassword As String
            Dim sFormato As String
            Dim sParametros As String

            sUsuario = Attr("Usuario").Value
            sPassword = Attr("Password").Value
            sFormato = Attr("Formato").Value.ToUpper()
            sParametros = Attr("Parametros").Value
            If Trim(sFormato) = "" Then
                nError = 606
                Return Respuesta("DEBE ENVIAR LA CLAVE DEL FORMATO", eTipoMensaje.tError, nError)
            End If

            If Trim(sParametros) = "" Then
                nError = 607
                Return Respuesta("DEBE ENVIAR LOS PARAMETROS DEL FORMATO", eTipoMensaje.tError, nError)
            End If

            'ABRIMOS UNA CONEXION
            If Not Conexion() Then Return Respuesta(sError, eTipoMensaje.tError)
            If Not LogIn(sUsuario, sPassword) Then Return Respuesta(sError, eTipoMensaje.tError)

            Return sComprobante

        Catch ex As System.Exception
            nError = 1
            sError = Respuesta(ex.Message, eTipoMensaje.tError, nError)
            Return sError
        End Try

    End Function

    ''' <summary>
    ''' Inserts or updates a product from the Encabezado element, then rebuilds its tax assignments,
    ''' all in one transaction on oVariables.conexion. Any failure rolls everything back and returns
    ''' False with the reason in sError. Success leaves a registered or updated message in sError.
    ''' </summary>
    Private Function Producto(ByVal oDocumento As XmlNode) As Boolean

        Dim oEncabezado As XmlNode
        Dim rR As ADODB.Recordset

        Dim xExiste As Boolean
        Dim xFecha As String

        Dim oCatalogo As New CatalogosPro.Catalogos
        sError = ""
        Try
            ' The transaction is opened first so that the product write, the tax deletion and the
            ' tax inserts commit or roll back together.
            oVariables.conexion.BeginTrans()
            xFecha = oFunciones.FormatFH(oFunciones.GetDate)

            oEncabezado = oDocumento.SelectSingleNode("Encabezado")
            SQL = ""
            SQL = SQL & "SELECT Pr_Cve_Producto "
            SQL = SQL & "FROM Producto "
            SQL = SQL & "WHERE "
            ' Whether the product exists decides what AddProducto does: its second argument is
            ' True only when no row with this key was found.
            SQL = SQL & "   Pr_Cve_Producto = '" & SqlTexto(oEncabezado.Item("Producto").InnerText) & "' "
            rR = oVariables.conexion.Execute(SQL)
            xExiste = False
            ' The recordset is closed only when a row came back; the reference is dropped in
            ' either case.
            If Not rR.EOF Then
                xExiste = True
                rR.Close()
            End If
            rR = Nothing

            Dim Prod As CatalogosPro.tProducto
            Prod = New CatalogosPro.tProducto
            Prod.Pr_Cve_Producto = oEncabezado.Item("Producto").InnerText
            Prod.Pr_Clave_Corta = oEncabezado.Item("ClaveCorta").InnerText
            Prod.Pr_Descripcion = oEncabezado.Item("Descripcion").InnerText
            ' Only the last 13 characters of the barcode are kept. A 15-character value such as
            ' 123456789012345 is stored as 3456789012345, and shorter values pass unchanged.
            Prod.Pr_Barras = Right(oEncabezado.Item("Barras").InnerText, 13)
            Prod.Pr_Descripcion_Corta = oEncabezado.Item("DescripcionCorta").InnerText
            Prod.Pr_Numero_Parte = oEncabezado.Item("NumeroParte").InnerText
            Prod.Pr_Unidad_Venta = oEncabezado.Item("UnidadVenta").InnerText
            Prod.Pr_Unidad_Compra = oEncabezado.Item("UnidadCompra").InnerText
            Prod.Pr_Unidad_Transferencia = oEncabezado.Item("UnidadTransferencia").InnerText
            Prod.Pr_Unidad_Control_1 = oEncabezado.Item("UnidadControl1").InnerText
            Prod.Pr_Unidad_Control_2 = oEncabezado.Item("UnidadControl2").InnerText
            Prod.Pr_Unidad_Costo = oEncabezado.Item("UnidadCosto").InnerText
            Prod.Pr_Tipo_Costeo = oEncabezado.Item("TipoCosteo").InnerText
            Prod.Pr_Tipo_Producto = oEncabezado.Item("TipoProducto").InnerText
            Prod.Ct_Cve_Categoria = oEncabezado.Item("Categoria").InnerText
            Prod.Dp_Cve_Departamento = oEncabezado.Item("Departamento").InnerText
            Prod.Mr_Cve_Marca = oEncabezado.Item("Marca").InnerText
            Prod.Ln_Cve_Linea = oEncabezado.Item("Linea").InnerText
            Prod.Fm_Cve_Familia = oEncabezado.Item("Familia").InnerText
            Prod.Sf_Cve_SubFamilia = oEncabezado.Item("SubFamilia").InnerText
            Prod.Cm_Cve_Comprador = oEncabezado.Item("Comprador").InnerText
            Prod.Pv_Cve_Proveedor = oEncabezado.Item("Proveedor").InnerText
            ' Prices are converted with CDbl. A missing element or non-numeric text throws, and
            ' the catch rolls the transaction back.
            Prod.Pr_Precio_1 = CDbl(oEncabezado.Item("Precio1").InnerText)
            Prod.Pr_Precio_2 = CDbl(oEncabezado.Item("Precio2").InnerText)
            Prod.Pr_Precio_3 = CDbl(oEncabezado.Item("Precio3").InnerText)
            Prod.Pr_Precio_4 = CDbl(oEncabezado.Item("Precio4").InnerText)
            Prod.Pr_Precio_5 = CDbl(oEncabezado.Item("Precio5").InnerText)
            Prod.Es_Cve_Estado = oEncabezado.Item("Estatus").InnerText

            oCatalogo = New CatalogosPro.Catalogos
            ' A False from AddProducto rolls back before any tax row is touched, and its Error
            ' text is reported.
            If Not oCatalogo.AddProducto(Prod, Not xExiste) Then
                oVariables.Conexion.RollbackTrans()
                sError = "Producto();" & oCatalogo.Error
                Return False
            End If
            oCatalogo = Nothing

            ' All existing tax rows for the product are removed first, so afterwards the set
            ' matches exactly the Impuesto elements that are non-empty in this document.
            SQL = "DELETE FROM Impuesto_Grupo_Impuesto WHERE Pr_Cve_Producto = '" & SqlTexto(Prod.Pr_Cve_Producto) & "' "
            oVariables.Conexion.Execute(SQL)

            ' Only whether the element is empty matters, not what it contains. Each of the four
            ' flags adds one row with its own fixed group and tax codes, all with application
            ' order 1, stamped with the current operator and server time.
            If oEncabezado.Item("Impuesto1").InnerText <> "" Then
                SQL = ""
                SQL = SQL & "INSERT INTO Impuesto_Grupo_Impuesto("
                SQL = SQL & "Gi_Cve_Grupo_Impuesto,"
                SQL = SQL & "Pr_Cve_Producto,Im_Cve_Impuesto,Orden_Aplicacion,"
                SQL = SQL & "Oper_Alta,Fecha_Alta,Oper_Ult_Modif,Fecha_Ult_Modif) "
                SQL = SQL & "VALUES("
                SQL = SQL & "'0008', "
                SQL = SQL & "'" & SqlTexto(Prod.Pr_Cve_Producto) & "', "
                SQL = SQL & "'0011', "
                SQL = SQL & "1, "
                SQL = SQL & "'" & SqlTexto(oVariables.OperadorActual) & "', "
                SQL = SQL & "'" & xFecha & "', "
                SQL = SQL & "'" & SqlTexto(oVariables.OperadorActual) & "', "
                SQL = SQL & "'" & xFecha & "')"
                oVariables.Conexion.Execute(SQL)
            End If

            If oEncabezado.Item("Impuesto2").InnerText <> "" Then
                SQL = ""
                SQL = SQL & "INSERT INTO Impuesto_Grupo_Impuesto("
                SQL = SQL & "Gi_Cve_Grupo_Impuesto,"
                SQL = SQL & "Pr_Cve_Producto,Im_Cve_Impuesto,Orden_Aplicacion,"
                SQL = SQL & "Oper_Alta,Fecha_Alta,Oper_Ult_Modif,Fecha_Ult_Modif) "
                SQL = SQL & "VALUES("
                SQL = SQL & "'0010', "
                SQL = SQL & "'" & SqlTexto(Prod.Pr_Cve_Producto) & "', "
                SQL = SQL & "'0013', "
                SQL = SQL & "1, "
                SQL = SQL & "'" & SqlTexto(oVariables.OperadorActual) & "', "
                SQL = SQL & "'" & xFecha & "', "
                SQL = SQL & "'" & SqlTexto(oVariables.OperadorActual) & "', "
                SQL = SQL & "'" & xFecha & "')"
                oVariables.Conexion.Execute(SQL)
            End If

            If oEncabezado.Item("Impuesto3").InnerText <> "" Then
                SQL = ""
                SQL = SQL & "INSERT INTO Impuesto_Grupo_Impuesto("
                SQL = SQL & "Gi_Cve_Grupo_Impuesto,"
                SQL = SQL & "Pr_Cve_Producto,Im_Cve_Impuesto,Orden_Aplicacion,"
                SQL = SQL & "Oper_Alta,Fecha_Alta,Oper_Ult_Modif,Fecha_Ult_Modif) "
                SQL = SQL & "VALUES("
                SQL = SQL & "'0007', "
                SQL = SQL & "'" & SqlTexto(Prod.Pr_Cve_Producto) & "', "
                SQL = SQL & "'0010', "
                SQL = SQL & "1, "
                SQL = SQL & "'" & SqlTexto(oVariables.OperadorActual) & "', "
                SQL = SQL & "'" & xFecha & "', "
                SQL = SQL & "'" & SqlTexto(oVariables.OperadorActual) & "', "
                SQL = SQL & "'" & xFecha & "')"
                oVariables.Conexion.Execute(SQL)
            End If

            If oEncabezado.Item("Impuesto4").InnerText <> "" Then
                SQL = ""
                SQL = SQL & "INSERT INTO Impuesto_Grupo_Impuesto("
                SQL = SQL & "Gi_Cve_Grupo_Impuesto,"
                SQL = SQL & "Pr_Cve_Producto,Im_Cve_Impuesto,Orden_Aplicacion,"
                SQL = SQL & "Oper_Alta,Fecha_Alta,Oper_Ult_Modif,Fecha_Ult_Modif) "
                SQL = SQL & "VALUES("
                SQL = SQL & "'0009', "
                SQL = SQL & "'" & SqlTexto(Prod.Pr_Cve_Producto) & "', "
                SQL = SQL & "'0012', "
                SQL = SQL & "1, "
                SQL = SQL & "'" & SqlTexto(oVariables.OperadorActual) & "', "
                SQL = SQL & "'" & xFecha & "', "
                SQL = SQL & "'" & SqlTexto(oVariables.OperadorActual) & "', "
                SQL = SQL & "'" & xFecha & "')"
                oVariables.Conexion.Execute(SQL)
            End If

            ' The result message is built after the commit. xExiste, from the earlier lookup,
            ' picks between updated and registered.
            oVariables.conexion.CommitTrans()
        Catch ex As SqlException
            oVariables.conexion.RollbackTrans()
            sError = "Producto();" & ex.Message
            Return False
        Catch ex As System.Exception
            oVariables.conexion.RollbackTrans()
            sError = "Producto();" & ex.Message
            Return False
        End Try

        If xExiste Then
            sError = "SE ACTUALIZO EL PRODUCTO: " & oEncabezado.Item("Producto").InnerText
        Else
            sError = "SE REGISTRO EL PRODUCTO: " & oEncabezado.Item("Producto").InnerText
        End If

        Return True

    End Function

#Region "Funciones Auxiliares"

    ''' <summary>
    ''' Checks credentials against the Operadores table in the security database or, when Tipo is
    ''' VENDEDOR, against the Vendedor table. On success it stores the acting operator and password
    ''' in oVariables. It needs the connection opened by Conexion and reports failure through sError
    ''' and nError.
    ''' </summary>
    Private Function LogIn(ByVal Usuario As String, ByVal Password As String, Optional ByVal Tipo As String = "OPERADOR") As Boolean

        Dim sPassword As String
        Dim oRS As New ADODB.Recordset
        Dim oCrypto As FARUTIL.Crypto
        Dim sOperador As String

        Try
            oCrypto = New FARUTIL.Crypto
            Select Case Tipo.ToUpper
                Case "OPERADOR"
                    SQL = ""
                    SQL = SQL & "SELECT * FROM " & oVariables.BaseSeguridad & "..Operadores "
                    ' BaseSeguridad names the database that holds Operadores, so the table is read
                    ' with a database-qualified name whatever BaseActual is set to. The user name
                    ' is quote-escaped through SqlTexto.
                    SQL = SQL & "WHERE Operador = '" & SqlTexto(Usuario) & "' "
                    oRS = oVariables.conexion.Execute(SQL)
                    If oRS.EOF Then
                        nError = 610
                        sError = "LogIn(); EL OPERADOR '" & Usuario & "' ES INCORRECTO"
                        Return False
                    End If

                    ' The stored key is passed through Crypto.Encrypt and then compared as text
                    ' with the Password sent. Callers must therefore send the already-encrypted
                    ' form, and the comparison is exact and case-sensitive.
                    sPassword = oCrypto.Encrypt(oRS.Fields("Clave").Value.ToString)
                    If Password <> sPassword Then
                        nError = 611
                        sError = "LogIn(); LA CONTRASEÑA DEL OPERADOR ES INCORRECTA"
                        Return False
                    End If

                    'PLOMEAMOS LOS USUARIOS EN LAS VARIABLES DE SESION
                    oVariables.OperadorActual = Usuario.ToUpper
                    ' The encrypted value, not a plain one, is kept as PasswordActual.
                    oVariables.PasswordActual = sPassword

                    oRS.Close()
                    oRS = Nothing
                    Return True

                Case "VENDEDOR"
                    SQL = ""
                    SQL = SQL & "SELECT * FROM Vendedor "
                    SQL = SQL & "WHERE Vn_Cve_Vendedor = '" & SqlTexto(Usuario) & "' "
                    oRS = oVariables.conexion.Execute(SQL)
                    If oRS.EOF Then
                        nError = 612
                        sError = "LogIn(); EL VENDEDOR '" & Usuario & "' ES INCORRECTO"
                        Return False
                    End If

                    sPassword = oCrypto.Encrypt(oRS.Fields("Vn_Password").Value.ToString)
                    ' A vendor linked to an operator acts under that operator's name. Without a
                    ' link, the vendor key itself, upper-cased, becomes OperadorActual.
                    sOperador = oRS.Fields("Vn_Operador").Value.ToString

                    If Password <> sPassword Then
                        nError = 614
                        sError = "LogIn(); LA CONTRASEÑA DEL VENDEDOR ES INCORRECTA"
                        Return False
                    End If

                    If sOperador <> "" Then
                        oVariables.OperadorActual = sOperador.ToUpper
                    Else
                        oVariables.OperadorActual = Usuario.ToUpper
                    End If
                    oVariables.PasswordActual = sPassword

                    oRS.Close()
                    oRS = Nothing
                    Return True

                Case Else
                    ' Any other Tipo is refused with 613 before the database is queried.
                    nError = 613
                    sError = "LogIn(); TIPO DE USUARIO NO DEFINIDO!!"
                    Return False
            End Select
        Catch ex As System.Exception
            sError = "LogIn(); " & ex.Message
            nError = 1
            Return False
        End Try


    End Function

    ''' <summary>
    ''' Closes the connection and releases both helper objects. Afterwards oVariables is Nothing, so
    ''' nothing in the same call may read the connection until Conexion runs again.
    ''' </summary>
    Private Function LogOut() As Boolean

        Try
            oVariables.conexion.Close()
            oVariables.conexion = Nothing
            oVariables = Nothing
            oFunciones = Nothing
            LogOut = True
        Catch ex As System.Exception
            sError = "LogOut();" & ex.Message
            LogOut = False
        End Try

    End Function

    ''' <summary>
    ''' Creates the variables object, starts and connects it, checks that the connection is open and
    ''' selects the target database. It then sets a session id, the session language and the date
    ''' format, and finally creates the functions object. Each step records Paso and a log line.
    ''' Failures return False with sError and nError set; exceptions return False with the Paso in
    ''' the text.
    ''' </summary>
    Private Function Conexion(Optional ByVal Empresa As String = "") As Boolean

        Dim nSessionID As Long

        Try
            Paso = 6.01
            ' Both helper objects are created from registered COM names through late binding.
            ' Their members are resolved only at run time, so a misspelled member fails only when
            ' it is reached.
            oVariables = CreateObject("variablesPRO.Variables")
            sLog = sLog & "Crea variablesPro.dll OK" & vbCrLf

            Paso = 6.02
            oVariables.Sistema = "Management Pro"
            oVariables.Version = "1.000.000"
            sLog = sLog & "Fija sistema y version OK" & vbCrLf

            Paso = 6.03
            If Not oVariables.Iniciar("", "", True) Then
                nError = 617
                sError = "Conexion(oVariables.Iniciar); IMPOSIBLE INICIAR [" & oVariables.ErrDescripcion & "]"
                Return False
            End If
            sLog = sLog & "Iniciar variablesPro OK" & vbCrLf

            Paso = 6.04
            If Not oVariables.Conectar(True) Then
                nError = 617
                sError = "Conexion(oVariables.Conectar); IMPOSIBLE CONECTAR [" & oVariables.ErrDescripcion & "]"
                Return False
            End If
            sLog = sLog & "Conectar variablesPro OK" & vbCrLf

            Paso = 6.05
            ' 1 is the ADO value for an open connection. Any other state is rejected with 617,
            ' even if Conectar reported success.
            If oVariables.Conexion.State <> 1 Then
                nError = 617
                sError = "Conexion(State); ESTADO DE CONEXION INCORRECTA  [" & oVariables.ErrDescripcion & "]"
                Return False
            End If
            sLog = sLog & "Variables.Conexion.State=" & oVariables.Conexion.State & " OK" & vbCrLf

            Paso = 6.06
            ' With no Empresa, the database comes from the GEN_DATABASE_APP_WEBSERVICE setting. If
            ' that is blank too, the call fails with 618 instead of staying on the default
            ' database.
            If Empresa = "" Then
                Empresa = oVariables.GetValor("GEN_DATABASE_APP_WEBSERVICE", 1, "T", "").ToString
                If Empresa = "" Then
                    nError = 618
                    sError = "Conexion(); NO SE HA CONFIGURADO LA VARIABLE: GEN_DATABASE_APP_WEBSERVICE"
                    Return False
                End If
            End If
            ' The logged value is BaseActual before the switch, which shows the database Conectar
            ' chose by default.
            sLog = sLog & "Variables.Conexion.DefaulBaseDatos=" & oVariables.BaseActual & " OK" & vbCrLf


            Paso = 6.07
            sLog = sLog & "Cambiando empresa: " & Empresa & vbCrLf

            oVariables.BaseActual = Empresa

            sLog = sLog & "Cambia la empresa OK" & vbCrLf

            ' Timer is the number of seconds since midnight, with a fraction. Assigning it to a
            ' Long rounds it, so a call at 13:30:15.6 gets 48616.
            nSessionID = Timer
            sLog = sLog & "SessionID:" & nSessionID

            Paso = 6.08
            oVariables.SessionID = nSessionID
            sLog = sLog & "Envia sessionID OK" & vbCrLf

            Paso = 6.09
            ' us_english and YMD make the server read date literals, such as the yyyy-MM-dd
            ' HH:mm:ss text from FormatFH, as year-month-day whatever the login's default language
            ' is.
            oVariables.Conexion.Execute("SET LANGUAGE us_english")
            sLog = sLog & "Cambia lenguaje OK" & vbCrLf

            Paso = 6.1
            oVariables.Conexion.Execute("SET DATEFORMAT YMD")
            sLog = sLog & "Cambia formato de fechaOK" & vbCrLf

            Paso = 6.11
            ' WEBSERVICE stays the operator until the document's Usuario or LogIn replaces it.
            oVariables.OperadorActual = "WEBSERVICE"
            sLog = sLog & "Envia operador OK" & vbCrLf

            '------------------------------------------------------------------------------------------------------------------------
            Paso = 6.12
            ' Created last, so a failure in any earlier step returns before this object exists.
            oFunciones = CreateObject("funcionesPRO.Funciones")
            sLog = sLog & "Crea funciones OK" & vbCrLf

            Return True
        Catch ex As System.Exception
            ' Session is Nothing when session state is not enabled for the web method, and the
            ' null-conditional keeps this message from throwing.
            sError = "Conexion(" & CStr(Paso) & ");" & ex.Message & vbCrLf & "Empresa:" & Empresa & vbCrLf & "SessionID:" & Session?.SessionID
            Return False
        End Try


    End Function

    ''' <summary>
    ''' Wraps a message in the XML envelope that every entry point returns. An error gives status
    ''' RECHAZADO with Tipo ERROR; the other kinds give ACEPTADO with ADVERTENCIA or INFORMACION.
    ''' The envelope also carries Numero and the current sComprobante.
    ''' </summary>
    Private Function Respuesta(ByVal Mensaje As String, ByVal Tipo As eTipoMensaje, Optional ByVal Numero As Long = 0) As String
        Dim sRespuesta As String
        Dim oResp As XmlDocument

        Try

            sRespuesta = ""
            sRespuesta = sRespuesta & "<?xml version='1.0' encoding='UTF-8'?>"
            Select Case Tipo
                Case eTipoMensaje.tError
                    sRespuesta = sRespuesta & "<Respuesta status='RECHAZADO'>"
                    ' Numero is 0 when the caller passes no number.
                    sRespuesta = sRespuesta & "<Mensaje Tipo='ERROR' Numero='" & Numero & "' ></Mensaje>"
                Case eTipoMensaje.tAdvertencia
                    sRespuesta = sRespuesta & "<Respuesta status='ACEPTADO'>"
                    sRespuesta = sRespuesta & "<Mensaje Tipo='ADVERTENCIA' Numero='" & Numero & "' ></Mensaje>"
                Case eTipoMensaje.tInformacion
                    sRespuesta = sRespuesta & "<Respuesta status='ACEPTADO'>"
                    sRespuesta = sRespuesta & "<Mensaje Tipo='INFORMACION' Numero='" & Numero & "' ></Mensaje>"
            End Select
            sRespuesta = sRespuesta & "<Comprobante></Comprobante>"
            sRespuesta = sRespuesta & "</Respuesta>"

            oResp = New XmlDocument
            oResp.LoadXml(sRespuesta)
            ' The message and the voucher are set through InnerText after parsing, so characters
            ' such as < or & in them, including whole XML payloads, are escaped rather than
            ' parsed. For example, Respuesta("OK", tInformacion) yields status ACEPTADO with a
            ' Mensaje of Tipo INFORMACION, Numero 0 and text OK.
            oResp.SelectSingleNode("/Respuesta/Mensaje").InnerText = Mensaje
            oResp.SelectSingleNode("/Respuesta/Comprobante").InnerText = sComprobante
            sRespuesta = oResp.InnerXml
            oResp = Nothing

            Respuesta = sRespuesta
        Catch ex As System.Exception
            ' If building the envelope fails, the caller receives this plain text instead of XML.
            Respuesta = "Respuesta();" & ex.Message
        End Try

    End Function

    ''' <summary>
    ''' For example, O'Brien becomes O''Brien, so the value stays a single SQL string literal when
    ''' placed between quotes.
    ''' </summary>
    Private Function SqlTexto(ByVal Valor As Object) As String
        'DUPLICA LAS COMILLAS PARA USAR EL VALOR DENTRO DE UNA CADENA SQL
        Return Replace(CStr(Valor), "'", "''")
    End Function

    ''' <summary>
    ''' Reads the current folio of an active digital invoice series (type 03 or 04, state not BA).
    ''' It returns -1 when the series is missing (error 619) or on an exception. It pairs with
    ''' UpdateSerie, which writes Consecutivo + 1 under the same filter: reading 120 and then
    ''' calling UpdateSerie(120, serie) leaves 121 for the next read.
    ''' </summary>
    Private Function GetFolioFactura(ByVal Serie As String) As Long

        Dim rR As New ADODB.Recordset
        Try
            SQL = ""
            SQL = SQL & "SELECT Fs_Folio, Fs_Tipo "
            SQL = SQL & "FROM Factura_Serie "
            SQL = SQL & "WHERE "
            SQL = SQL & "   Fs_Tipo IN ('03','04') AND "
            SQL = SQL & "   Fs_Cve_Factura_Serie = '" & SqlTexto(Serie) & "' AND "
            SQL = SQL & "   Es_Cve_Estado <> 'BA'"
            rR = oVariables.conexion.Execute(SQL)
            If rR.EOF Then
                nError = 619
                sError = "GetFolioFactura();" & "LA SERIE DIGITAL: " & Serie & ", NO EXISTE"
                GetFolioFactura = -1
                Return -1
            End If

            'DEVOLVEMOS EL CONSECUTIVO 
            GetFolioFactura = rR.Fields("Fs_Folio").Value

        Catch ex As System.Exception
            sError = "GetFolioFactura();" & ex.Message
            GetFolioFactura = -1
        End Try
    End Function

    ''' <summary>
    ''' Overwrites the folio with a value computed here instead of incrementing it in SQL, so the
    ''' number passed in must be the one just read.
    ''' </summary>
    Private Function UpdateSerie(ByVal Consecutivo As Long, ByVal Fc_Serie As String) As Boolean

        Try
            SQL = ""
            SQL = SQL & "UPDATE Factura_Serie SET "
            SQL = SQL & "   Fs_Folio = " & CStr(Consecutivo + 1) & " "
            SQL = SQL & "WHERE "
            SQL = SQL & "   Fs_Cve_Factura_Serie = '" & SqlTexto(Fc_Serie) & "' AND "
            SQL = SQL & "   Es_Cve_Estado <> 'BA' AND "
            SQL = SQL & "   Fs_Tipo IN ('03','04') "
            oVariables.Conexion.Execute(SQL)
            UpdateSerie = True

        Catch ex As System.Exception
            sError = "UpdateSerie();" & ex.Message
            UpdateSerie = False
        End Try

    End Function

    ''' <summary>
    ''' Builds a padded folio in which the zero mask fills what is left of iMaxLenght after the
    ''' series and the separator. SetSerie("42", "AB", 10, "-") gives n = 10 - 2 - 1 = 7, mask
    ''' 0000000 and result AB-0000042. Under On Error Resume Next, any error is skipped and the
    ''' function returns whatever had been assigned so far.
    ''' </summary>
    Private Function SetSerie(ByVal Fc_Consecutivo As String, ByVal Fc_Serie As String,
    Optional ByVal iMaxLenght As Integer = 10, Optional ByVal sSeparador As String = "") As String

        On Error Resume Next

        Dim n As Integer
        Dim sCeros As String

        n = iMaxLenght - Len(Fc_Serie)
        n = n - Len(sSeparador)

        sCeros = StrDup(n, "0")

        ' With no series, the consecutive is formatted without Val and without a separator, and
        ' the mask length subtracts only the separator.
        If Fc_Serie = "" Then
            SetSerie = Format(Fc_Consecutivo, sCeros)
            Return SetSerie
        End If

        SetSerie = Fc_Serie & sSeparador & Format(Val(Fc_Consecutivo), sCeros)
    End Function

    ''' <summary>
    ''' Cancels the pedido recorded for an external service id and folio. A pedido that is missing
    ''' or already in state CA is not treated as an error: the method returns True with the
    ''' explanation in sError and 621 or 622 in nError, so the caller answers ACEPTADO. It returns
    ''' False only when Cancelar_Pedido fails or an exception occurs.
    ''' </summary>
    Private Function CancelaPedido(ByVal oDocumento As XmlNode) As Boolean

        Dim sFolio As String
        Dim oEncabezado As XmlNode
        Dim oPedido As pedidosPRO.Pedido
        Dim rR As ADODB.Recordset

        sError = ""
        Try
            oPedido = New pedidosPRO.Pedido
            oEncabezado = oDocumento.SelectSingleNode("Encabezado")

            SQL = ""
            ' TOP 1 without ORDER BY takes whichever matching row the server returns first when
            ' several rows match.
            SQL = SQL & "SELECT TOP 1 Pd_Folio, Es_Cve_Estado FROM Pedido "
            SQL = SQL & "WHERE "
            SQL = SQL & "   Pd_Tabla = '" & SqlTexto(oEncabezado.Item("IdServicio").InnerText) & "' AND "
            SQL = SQL & "   Pd_Documento  = '" & SqlTexto(oEncabezado.Item("Folio").InnerText) & "' "
            rR = oVariables.conexion.Execute(SQL)
            sFolio = ""
            If rR.EOF Then
                nError = 621
                sError = "EL PEDIDO: " & oEncabezado.Item("IdServicio").InnerText & ", NO EXISTE"
                rR = Nothing
                Return True
            Else
                If rR.Fields.Item("Es_Cve_Estado").Value.ToString = "CA" Then
                    nError = 622
                    sError = "EL PEDIDO: " & oEncabezado.Item("IdServicio").InnerText & ", YA FUE CANCELADO"
                    rR.Close()
                    rR = Nothing
                    Return True
                End If
                sFolio = rR.Fields.Item("Pd_Folio").Value.ToString
                rR.Close()
                rR = Nothing
            End If

            ' The pedidos component does the cancellation itself, using the internal folio found
            ' above rather than the external one.
            If Not oPedido.Cancelar_Pedido(sFolio) Then
                sError = "CancelaPedido(); " & oPedido.Error
                oPedido = Nothing
                Return False
            End If

        Catch ex As SqlException
            sError = "CancelaPedido(); " & ex.Message
            oPedido = Nothing
            Return False
        Catch ex As System.Exception
            sError = "CancelaPedido(); " & ex.Message
            oPedido = Nothing
            Return False
        End Try

        sError = "SE CANCELO EL PEDIDO: " & sFolio
        Return True

    End Function

#End Region

    ''' <summary>
    ''' Vendor CRM entry point. It logs in as VENDEDOR, and Tipo GET returns the vendor's pending
    ''' follow-ups as XML inside the Mensaje. Tipo is compared as sent, without upper-casing, so
    ''' only GET and SET in capitals are accepted.
    ''' </summary>
    <WebMethod(Description:="Recibe datos del vendedor")> _
    Public Function DatosCrm(ByVal DOCUMENTO As String) As String

        Try
            If DOCUMENTO.Trim() = "" Then
                nError = 602
                Return Respuesta("DEBE ENVIAR UN DOCUMENTO EN FORMATO XML", eTipoMensaje.tError, nError)
            End If

            'VALIDAMOS QUE EL DOCUMENTO SEA UN XML 
            oXml = New XmlDocument
            oXml.LoadXml(DOCUMENTO)

            'OBTENEMOS EL NODO DOCUMENTO
            Dim oDocumento As XmlNode
            oDocumento = oXml.SelectSingleNode("Documento")
            Dim Attr As XmlAttributeCollection
            Attr = oDocumento.Attributes

            Dim sUsuario As String
            Dim sPassword As String
            Dim sTipo As String

            sUsuario = Attr("Usuario").Value
            sPassword = Attr("Password").Value
            sTipo = Attr("Tipo").Value

            'ABRIMOS UNA CONEXION
            If Not Conexion() Then Return Respuesta(sError, eTipoMensaje.tError)

            'VERIFICAMOS LOS DATOS DE ACCESO
            If Not LogIn(sUsuario, sPassword, "VENDEDOR") Then Return Respuesta(sError, eTipoMensaje.tError)

            Select Case sTipo
                Case "GET"
                    If Not GetDatosCrm(sUsuario) Then
                        Return Respuesta(sError, eTipoMensaje.tError)
                    Else
                        ' A result with rows gives INFORMACION; an empty one gives ADVERTENCIA
                        ' with the no-records text.
                        If bFirmado Then
                            Return Respuesta(sError, eTipoMensaje.tInformacion)
                        Else
                            Return Respuesta(sError, eTipoMensaje.tAdvertencia)
                        End If
                    End If

                ' SET has no action here. It falls through to LogOut, and the method returns an
                ' empty string instead of an envelope.
                Case "SET"

                Case Else
                    nError = 623
                    Return Respuesta("EL TIPO ES INCORRECTO, SOLO PUEDE SER GET O SET: " & sTipo, eTipoMensaje.tError, nError)
            End Select

            LogOut()

            Return ""

        Catch ex As SqlException
            Return Respuesta(ex.Message, eTipoMensaje.tError)
        Catch ex As System.Exception
            Return Respuesta(ex.Message, eTipoMensaje.tError)
        End Try

    End Function

    ''' <summary>
    ''' Builds an XML list of up to 20 active follow-ups on the vendor's opportunities, ordered by
    ''' follow-up date, and leaves it in sError for DatosCrm. bFirmado records whether any row was
    ''' found.
    ''' </summary>
    Private Function GetDatosCrm(ByVal iVendedor As String) As Boolean

        Dim rR As ADODB.Recordset
        Dim sRetorno As String
        Dim j As Integer
        Dim bRetrasadas As Boolean

        Try
            sError = ""
            rR = New ADODB.Recordset()

            ' CRM_INCLUIR_RETRASADAS decides whether follow-ups dated before today are included,
            ' or only today's.
            bRetrasadas = CBool(oVariables.GetValor("CRM_INCLUIR_RETRASADAS", 1, "B", "0"))

            SQL = ""
            SQL = SQL & "SELECT TOP 20 "
            SQL = SQL & "   Op_Folio, "
            SQL = SQL & "   ISNULL(Sg_Evento, '') AS CveEvento, "
            SQL = SQL & "   ISNULL(Sg_Comentario, '') AS SgComentario, "
            ' A follow-up with no date is treated as dated today, so it passes both date filters
            ' and sorts with today's entries.
            SQL = SQL & "   ISNULL(Sg_Fecha, '" & oFunciones.FormatF(oFunciones.GetDate) & "') AS Seguimiento, "
            SQL = SQL & "   ISNULL(Cl_Cve_Cliente, '') AS Cl_Cve_Cliente, "
            SQL = SQL & "   ISNULL(Cl_Descripcion, Op_Descripcion) AS Cliente, "
            SQL = SQL & "   ISNULL(Te_Cve_Tipo_Evento, '') AS Te_Cve_Tipo_Evento, "
            SQL = SQL & "   ISNULL(Te_Descripcion, '') AS Evento "
            SQL = SQL & "FROM Oportunidad "
            SQL = SQL & "   INNER JOIN Seguimiento_CRM ON Oportunidad.Op_Folio = Seguimiento_CRM.Sg_Origen_Valor AND Seguimiento_CRM.Sg_Origen = 'OPORTUNIDAD' "
            SQL = SQL & "   LEFT JOIN Cliente ON Oportunidad.Op_Cliente = Cliente.Cl_Cve_Cliente "
            SQL = SQL & "   LEFT JOIN Tipo_Evento ON Seguimiento_CRM.Sg_Evento = Tipo_Evento.Te_Cve_Tipo_Evento "
            SQL = SQL & "WHERE"
            SQL = SQL & "   Seguimiento_CRM.Es_Cve_Estado = 'AC' AND "
            SQL = SQL & "   Sg_Evento <> '' AND "
            SQL = SQL & "   Op_Vendedor = '" & SqlTexto(iVendedor) & "' AND "
            SQL = SQL & "   Op_Seguimiento NOT IN (1,2) AND "
            If bRetrasadas = True Then
                SQL = SQL & "   ISNULL(Sg_Fecha, '" & oFunciones.FormatF(oFunciones.GetDate) & "') <= '" & oFunciones.FormatF(oFunciones.GetDate) & "' "
            Else
                SQL = SQL & "   ISNULL(Sg_Fecha, '" & oFunciones.FormatF(oFunciones.GetDate) & "') = '" & oFunciones.FormatF(oFunciones.GetDate) & "' "
            End If
            SQL = SQL & "ORDER BY "
            SQL = SQL & "   ISNULL(Sg_Fecha, '" & oFunciones.FormatF(oFunciones.GetDate) & "')"

            rR.Open(SQL, oVariables.conexion, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockReadOnly)

            sRetorno = ""
            sRetorno = sRetorno & " <Documento>"
            sRetorno = sRetorno & "  <Oportunidades>"

            If rR.EOF = False Then
                j = 0
                While rR.EOF = False
                    j = j + 1

                    ' Each row becomes an element with a numbered name (Oportunidad1, Oportunidad2
                    ' and so on) whose attributes hold the column values as read.
                    sRetorno = sRetorno & "<Oportunidad" & CStr(j) & " Folio='" & rR.Fields.Item("Op_Folio").Value.ToString & "' "
                    sRetorno = sRetorno & "     Cliente='" & rR.Fields.Item("Cliente").Value.ToString & "' "
                    sRetorno = sRetorno & "     Evento='" & rR.Fields.Item("Evento").Value.ToString & "' "
                    sRetorno = sRetorno & "     Fecha='" & rR.Fields.Item("Seguimiento").Value.ToString & "' "
                    sRetorno = sRetorno & "     CveEvento='" & rR.Fields.Item("CveEvento").Value.ToString & "' "
                    sRetorno = sRetorno & "     SgComentario='" & rR.Fields.Item("SgComentario").Value.ToString & "' "
                    sRetorno = sRetorno & "/>"

                    rR.MoveNext()
                End While
                rR.Close()
                bFirmado = True
            Else
                ' With no rows, the list holds plain text instead of elements and bFirmado is
                ' False.
                sRetorno = sRetorno & "NO SE ENCONTRARON REGISTROS"
                bFirmado = False
            End If

            sRetorno = sRetorno & "  </Oportunidades>"
            sRetorno = sRetorno & " </Documento>"
            rR = Nothing
        Catch ex As SqlException
            sError = "GetDatosCrm(); " & ex.Message
            Return False
        Catch ex As System.Exception
            sError = "GetDatosCrm(); " & ex.Message
            Return False
        End Try

        ' The XML travels in sError, and Respuesta later escapes it as the text of Mensaje.
        sError = sRetorno
        Return True
    End Function

    ''' <summary>
    ''' Runs the query text found in Documento/Sql through a read-only static cursor and returns
    ''' every column of every row as attributes of numbered Registro elements. The answer is
    ''' INFORMACION, or ADVERTENCIA when no row came back. The method opens the connection itself
    ''' and closes it with LogOut before answering.
    ''' </summary>
    <WebMethod(Description:="Recibe sentencia a ejecutar")>
    Private Function EjecutaSql(ByVal DOCUMENTO As String) As String

        Dim rR As ADODB.Recordset
        Dim sRetorno As String
        Dim sRegistro As String
        Dim i As Integer
        Dim j As Integer
        Dim b As Boolean

        Dim oSql As XmlNode

        Try
            sError = ""
            rR = New ADODB.Recordset()

            If DOCUMENTO.Trim() = "" Then : nError = 602 : Return Respuesta("DEBE ENVIAR UN DOCUMENTO EN FORMATO XML", eTipoMensaje.tError, nError) : End If

            'VALIDAMOS QUE EL DOCUMENTO SEA UN XML 
            oXml = New XmlDocument
            oXml.LoadXml(DOCUMENTO)

            'OBTENEMOS EL NODO SQL
            oSql = oXml.SelectSingleNode("Documento/Sql")

            'ABRIMOS UNA CONEXION
            If Not Conexion() Then Return Respuesta(sError, eTipoMensaje.tError)

            SQL = oSql.InnerText
            ' The statement runs exactly as received.
            rR.Open(SQL, oVariables.conexion, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockReadOnly)

            sRegistro = ""
            sRetorno = ""
            sRetorno = sRetorno & " <Documento>"
            sRetorno = sRetorno & "  <Registros>"

            If rR.EOF = False Then
                j = 0
                While Not rR.EOF
                    j = j + 1

                    ' sRegistro accumulates across rows, so two rows give Registro1 and then
                    ' Registro2, each with one name='value' pair per column.
                    sRegistro += "<Registro" & CStr(j)
                    For i = 0 To rR.Fields.Count - 1
                        sRegistro = sRegistro & "     " & rR.Fields(i).Name & "='" & rR.Fields(i).Value.ToString & "' "
                    Next

                    sRegistro += "/>"
                    rR.MoveNext()

                End While

                rR.Close()
            End If

            ' b records whether any row was produced, and picks the kind of response after the
            ' Try.
            b = True
            If sRegistro = "" Then
                sRegistro = "NO SE ENCONTRARON REGISTROS"
                b = False
            End If

            sRetorno = sRetorno & sRegistro
            sRetorno = sRetorno & "  </Registros>"
            sRetorno = sRetorno & " </Documento>"
            rR = Nothing

            LogOut()

        Catch ex As SqlException
            Return Respuesta(ex.Message, eTipoMensaje.tError)
        Catch ex As System.Exception
            Return Respuesta(ex.Message, eTipoMensaje.tError)
        End Try

        If b Then
            Return Respuesta(sRetorno, eTipoMensaje.tInformacion)
        Else
            Return Respuesta(sRetorno, eTipoMensaje.tAdvertencia)
        End If

    End Function

    ''' <summary>
    ''' Applies one wallet movement described by the child elements Monedero, Tabla, Documento,
    ''' Fecha, Referencia, Importe, Tipo and Comentario, all required, inside a transaction. Tipo 0
    ''' applies the movement as income and 1 as expense; any other value fails with 625.
    ''' </summary>
    Private Function Monedero_Movimiento(ByVal oDocumento As XmlNode) As Boolean

        sError = ""
        ' nError starts at 1, so any failure that does not set its own number reports 1.
        nError = 1

        Try
            oVariables.conexion.BeginTrans()

            Dim oMonedero As New formapagoPRO.monedero
            Dim sMonedero As String
            Dim sTablaMovimiento As String
            Dim sDocumento As String
            Dim dFecha As Date
            Dim sReferencia As String
            Dim nImporte As Double
            Dim iTipo As formapagoPRO.eTipo
            Dim sComentario As String

            ' The default indexer returns the first child element with that name. A missing one
            ' gives Nothing, InnerText throws and the transaction is rolled back.
            sMonedero = oDocumento("Monedero").InnerText
            sTablaMovimiento = oDocumento("Tabla").InnerText
            sDocumento = oDocumento("Documento").InnerText
            ' CDate, CDbl and CInt follow the server's current culture, so a date or amount that
            ' culture cannot parse throws here.
            dFecha = CDate(oDocumento("Fecha").InnerText)
            sReferencia = oDocumento("Referencia").InnerText
            nImporte = CDbl(oDocumento("Importe").InnerText)
            iTipo = CInt(oDocumento("Tipo").InnerText)
            sComentario = oDocumento("Comentario").InnerText

            Select Case iTipo
                Case "0"
                    If Not oMonedero.Aplicar_Pago_WS(sMonedero, sTablaMovimiento, sDocumento, dFecha, sReferencia, nImporte, formapagoPRO.eTipo.tIngreso, sComentario) Then
                        oVariables.conexion.RollbackTrans()
                        sError = "Monedero_Movimiento();" & oMonedero.Error
                        nError = oMonedero.NumeroError
                        oMonedero = Nothing
                        Return False
                    End If

                Case "1"
                    If Not oMonedero.Aplicar_Pago_WS(sMonedero, sTablaMovimiento, sDocumento, dFecha, sReferencia, nImporte, formapagoPRO.eTipo.tEgreso, sComentario) Then
                        oVariables.conexion.RollbackTrans()
                        sError = "Monedero_Movimiento();" & oMonedero.Error
                        nError = oMonedero.NumeroError
                        oMonedero = Nothing
                        Return False
                    End If

                Case Else
                    oVariables.conexion.RollbackTrans()
                    sError = "Monedero_Movimiento();" & "EL NODO TIPO SOLO PUEDE CONTENER TIPO 0 o 1"
                    nError = 625
                    Return False
            End Select

            oMonedero = Nothing
            ' The commit happens only after Aplicar_Pago_WS has succeeded.
            oVariables.conexion.CommitTrans()
        Catch ex As System.Exception
            oVariables.conexion.RollbackTrans()
            sError = "Monedero_Movimiento(); " & ex.Message
            nError = 1
            Return False
        End Try

        Return True

    End Function

    ''' <summary>
    ''' Lists the printers installed on the server as a Printers element with a Count attribute and
    ''' one Print element per name. The string is returned as is, not in an envelope, and is empty
    ''' when no printer is installed. A connection to the INGENIERIA database must succeed first; a
    ''' failure there is the only outcome returned as an envelope.
    ''' </summary>
    <WebMethod(Description:="Obtiene impresoras instaladas en el servidor")>
    Public Function GetImpresoras() As String

        If Not Conexion("INGENIERIA") Then Return Respuesta(sError, eTipoMensaje.tError)

        Dim sRetorno As String
        sRetorno = ""

        Dim sImpresora As String
        If PrinterSettings.InstalledPrinters.Count > 0 Then
            sRetorno = ""
            sRetorno = sRetorno & "<Printers Count = '" & PrinterSettings.InstalledPrinters.Count & "'>"
            For Each sImpresora In PrinterSettings.InstalledPrinters
                sRetorno = sRetorno & "<Print>" & sImpresora & "</Print>"
            Next
            sRetorno = sRetorno & "</Printers>"
        End If

        Return sRetorno

    End Function

    ''' <summary>
    ''' Marks an invoice for printing. After logging in against the given Empresa, it sets
    ''' Fc_impresora to Impresora and Fc_impreso to NO on the Factura_Encabezado row whose Fc_Folio
    ''' equals Parametros.
    ''' </summary>
    <WebMethod(Description:="Manda a imprimir un formato de impresion")>
    Public Function ImprimirFormato(ByVal Usuario As String, ByVal Password As String, ByVal Empresa As String,
    ByVal Formato As String, ByVal Parametros As String, ByVal Impresora As String, ByVal Laser As String) As String

        ' Conexion and LogIn run before the Try. Both catch their own exceptions and return False,
        ' which becomes an error envelope.
        If Not Conexion(Empresa) Then Return Respuesta(sError, eTipoMensaje.tError)
        If Not LogIn(Usuario, Password) Then Return Respuesta(sError, eTipoMensaje.tError)

        Try

            SQL = ""
            SQL = SQL & "UPDATE Factura_Encabezado SET "
            SQL = SQL & "   Fc_impresora = '" & SqlTexto(Impresora) & "', "
            SQL = SQL & "   Fc_impreso = 'NO' "
            SQL = SQL & "WHERE Fc_Folio = '" & SqlTexto(Parametros) & "' "
            oVariables.Conexion.Execute(SQL)

            ' The success message is returned whether or not any row matched the folio.
            Return Respuesta("EL DOCUMENTO " & Parametros & ", SE ENVIO CORRECTAMENTE", eTipoMensaje.tInformacion)
        Catch ex As System.Exception
            Return Respuesta(ex.Message, eTipoMensaje.tError)
        End Try

    End Function

    ''' <summary>
    ''' Cancels a call-center pedido. It finds the first non-canceled order for the service id and
    ''' folio and cancels it through the call-center component. It then marks the row CA with the
    ''' reason, dates and operator, and writes a call-center log entry. These last three steps run
    ''' inside one transaction.
    ''' </summary>
    Private Function Cancela_Call_Center_Pedido(ByVal oDocumento As XmlNode) As Boolean

        Dim xFecha As Date
        Dim sFolio As String
        Dim oEncabezado As XmlNode
        Dim rR As ADODB.Recordset

        Dim sId As String
        Dim sMotivo As String
        Dim sSucursal As String
        Dim sFormaPago As String
        Dim oCcp As callcenterPedidoPro.CallcenterPedido

        Try
            oEncabezado = oDocumento.SelectSingleNode("Encabezado")
            SQL = ""
            SQL = SQL & "SELECT TOP 1 "
            SQL = SQL & "   Pd_Folio "
            SQL = SQL & "FROM Call_Center_Pedido "
            SQL = SQL & "WHERE "
            SQL = SQL & "   Pd_Tabla = '" & SqlTexto(oEncabezado.Item("IdServicio").InnerText) & "' AND "
            SQL = SQL & "   Pd_Documento  = '" & SqlTexto(oEncabezado.Item("Folio").InnerText) & "' AND "
            SQL = SQL & "   Es_Cve_Estado <> 'CA' "
            ' The lookup runs before BeginTrans. If nothing matches, sFolio stays empty, and that
            ' empty value is what Cancelar_Pedido and the update receive.
            rR = oVariables.conexion.Execute(SQL)

            sFolio = ""
            If Not rR.EOF Then
                sFolio = rR.Fields.Item("Pd_Folio").Value.ToString
            End If
            rR = Nothing

            oVariables.conexion.BeginTrans()

            sId = oEncabezado.Item("IdServicio").InnerText

            oCcp = New callcenterPedidoPro.CallcenterPedido
            sSucursal = oEncabezado.Item("Sucursal").InnerText
            sFormaPago = oEncabezado.Item("FormaPago").InnerText
            sMotivo = ""

            ' Comentario is optional and becomes the cancellation reason. Sucursal and FormaPago
            ' are required and are passed only to Cancelar_Pedido.
            If oEncabezado.Item("Comentario") IsNot Nothing Then sMotivo = oEncabezado.Item("Comentario").InnerText

            If Not oCcp.Cancelar_Pedido(sFolio, sSucursal, sFormaPago) Then
                oVariables.conexion.RollbackTrans()
                sError = "Cancela_Call_Center_Pedido(); " & vbCrLf & oCcp.Error
                oCcp = Nothing
                Return False
            End If

            ' One server time stamps both the cancellation and the last modification.
            xFecha = oFunciones.GetDate

            SQL = ""
            SQL = SQL & "UPDATE Call_Center_Pedido SET "
            SQL = SQL & "   Es_Cve_Estado = 'CA', "
            SQL = SQL & "   Pd_Motivo_Cancelacion = '" & SqlTexto(sMotivo) & "',"
            SQL = SQL & "   Fecha_Baja = '" & oFunciones.FormatFH(xFecha) & "', "
            SQL = SQL & "   Oper_Baja = '" & SqlTexto(oVariables.OperadorActual) & "', "
            SQL = SQL & "   Fecha_Ult_Modif = '" & oFunciones.FormatFH(xFecha) & "', "
            SQL = SQL & "   Oper_Ult_Modif = '" & SqlTexto(oVariables.OperadorActual) & "' "
            SQL = SQL & "FROM Call_Center_Pedido "
            SQL = SQL & "WHERE "
            SQL = SQL & "   Pd_Folio = '" & sFolio & "' "

            oVariables.conexion.Execute(SQL)

            ' The branch used for the log entry is read back from the stored order through
            ' Existe_Clave, replacing the one sent in the document.
            sSucursal = oFunciones.Existe_Clave("Call_Center_Pedido",
                   "Pd_folio", sFolio, "Sc_Cve_Sucursal")

            ' The log entry records the service id with the marker ESTADO-CA, under the folio that
            ' GetCallCenterFolio returns for that branch.
            oFunciones.CallCenterLog(sSucursal, oFunciones.GetCallCenterFolio(sSucursal), "ACTUALIZA PEDIDO REMOTO",
                  "CALL_CENTER_PEDIDO", sId, "ESTADO-CA")

            oVariables.conexion.CommitTrans()

        Catch ex As SqlException
            oVariables.conexion.RollbackTrans()
            sError = "Cancela_Call_Center_Pedido();" & ex.Message
            Return False
        Catch ex As System.Exception
            oVariables.conexion.RollbackTrans()
            sError = "Cancela_Call_Center_Pedido();" & ex.Message
            Return False
        End Try

        Return True

    End Function

    ''' <summary>
    ''' Same steps as Cancela_Call_Center_Pedido, except that the cancellation goes through
    ''' Cancelar_Pedido_Comanda. The row update and the log entry are identical, including the
    ''' ESTADO-CA marker.
    ''' </summary>
    Private Function Cancela_Call_Center_Pedido_Comanda(ByVal oDocumento As XmlNode) As Boolean

        Dim xFecha As Date
        Dim sFolio As String
        Dim oEncabezado As XmlNode
        Dim rR As ADODB.Recordset

        Dim sId As String
        Dim sMotivo As String
        Dim sSucursal As String
        Dim sFormaPago As String
        Dim oCcp As callcenterPedidoPro.CallcenterPedido

        Try
            oEncabezado = oDocumento.SelectSingleNode("Encabezado")
            SQL = ""
            SQL = SQL & "SELECT TOP 1 "
            SQL = SQL & "   Pd_Folio "
            SQL = SQL & "FROM Call_Center_Pedido "
            SQL = SQL & "WHERE "
            SQL = SQL & "   Pd_Tabla = '" & SqlTexto(oEncabezado.Item("IdServicio").InnerText) & "' AND "
            SQL = SQL & "   Pd_Documento  = '" & SqlTexto(oEncabezado.Item("Folio").InnerText) & "' AND "
            SQL = SQL & "   Es_Cve_Estado <> 'CA' "
            rR = oVariables.conexion.Execute(SQL)

            sFolio = ""
            If Not rR.EOF Then
                sFolio = rR.Fields.Item("Pd_Folio").Value.ToString
            End If
            rR = Nothing

            oVariables.conexion.BeginTrans()

            sId = oEncabezado.Item("IdServicio").InnerText

            oCcp = New callcenterPedidoPro.CallcenterPedido
            sSucursal = oEncabezado.Item("Sucursal").InnerText
            sFormaPago = oEncabezado.Item("FormaPago").InnerText
            sMotivo = ""

            If oEncabezado.Item("Comentario") IsNot Nothing Then sMotivo = oEncabezado.Item("Comentario").InnerText

            If Not oCcp.Cancelar_Pedido_Comanda(sFolio, sSucursal, sFormaPago) Then
                oVariables.conexion.RollbackTrans()
                sError = "Cancela_Call_Center_Pedido_Comanda(); " & vbCrLf & oCcp.Error
                oCcp = Nothing
                Return False
            End If

            xFecha = oFunciones.GetDate

            SQL = ""
            SQL = SQL & "UPDATE Call_Center_Pedido SET "
            SQL = SQL & "   Es_Cve_Estado = 'CA', "
            SQL = SQL & "   Pd_Motivo_Cancelacion = '" & SqlTexto(sMotivo) & "',"
            SQL = SQL & "   Fecha_Baja = '" & oFunciones.FormatFH(xFecha) & "', "
            SQL = SQL & "   Oper_Baja = '" & SqlTexto(oVariables.OperadorActual) & "', "
            SQL = SQL & "   Fecha_Ult_Modif = '" & oFunciones.FormatFH(xFecha) & "', "
            SQL = SQL & "   Oper_Ult_Modif = '" & SqlTexto(oVariables.OperadorActual) & "' "
            SQL = SQL & "FROM Call_Center_Pedido "
            SQL = SQL & "WHERE "
            SQL = SQL & "   Pd_Folio = '" & sFolio & "' "

            oVariables.conexion.Execute(SQL)

            sSucursal = oFunciones.Existe_Clave("Call_Center_Pedido",
                   "Pd_folio", sFolio, "Sc_Cve_Sucursal")

            oFunciones.CallCenterLog(sSucursal, oFunciones.GetCallCenterFolio(sSucursal), "ACTUALIZA PEDIDO REMOTO",
                  "CALL_CENTER_PEDIDO", sId, "ESTADO-CA")

            oVariables.conexion.CommitTrans()

        Catch ex As SqlException
            oVariables.conexion.RollbackTrans()
            sError = "Cancela_Call_Center_Pedido_Comanda();" & ex.Message
            Return False
        Catch ex As System.Exception
            oVariables.conexion.RollbackTrans()
            sError = "Cancela_Call_Center_Pedido_Comanda();" & ex.Message
            Return False
        End Try

        Return True

    End Function

    ''' <summary>
    ''' Applies a status sent from the order's origin to the call-center order whose Pd_Folio equals
    ''' Origen, and logs the change. For any status other than PA, it also records the branch folios
    ''' and the driver in Call_Center_Pedido_Folio_Sucursal when that table exists. Everything runs
    ''' in one transaction.
    ''' </summary>
    Private Function Actualiza_Call_Center_Pedido_Origen(ByVal oDocumento As XmlNode) As Boolean

        Dim oEncabezado As XmlNode
        Dim rR As ADODB.Recordset

        Dim sEstatus As String
        Dim sOrigen As String
        Dim sComentario As String
        Dim sFolio As String
        Dim sFolioKey As String
        Dim sFolioComanda As String
        Dim sChofer As String
        Dim xFecha As Date

        Try

            oEncabezado = oDocumento.SelectSingleNode("Encabezado")

            ' Estatus and Origen are required elements. Pd_Folio, Comanda, Chofer and Comentario
            ' are optional and default to empty text.
            sEstatus = oEncabezado("Estatus").InnerText
            sOrigen = oEncabezado("Origen").InnerText

            sFolio = ""
            If oEncabezado("Pd_Folio") IsNot Nothing Then sFolio = oEncabezado("Pd_Folio").InnerText

            sFolioComanda = ""
            If oEncabezado("Comanda") IsNot Nothing Then sFolioComanda = oEncabezado("Comanda").InnerText

            sChofer = ""
            If oEncabezado("Chofer") IsNot Nothing Then sChofer = oEncabezado("Chofer").InnerText

            sComentario = ""
            If oEncabezado("Comentario") IsNot Nothing Then sComentario = oEncabezado("Comentario").InnerText

            xFecha = oFunciones.GetDate

            oVariables.conexion.BeginTrans()

            SQL = ""
            SQL = SQL & "UPDATE Call_Center_Pedido SET "
            SQL = SQL & "   Es_Cve_Estado = '" & SqlTexto(sEstatus) & "', "
            ' Only status CA also fills the cancellation reason, the baja date and the baja
            ' operator. Other statuses change just the state and the modification stamps.
            If sEstatus = "CA" Then
                SQL = SQL & "Pd_Motivo_Cancelacion = '" & SqlTexto(sComentario) & "',"
                SQL = SQL & "Fecha_Baja = '" & oFunciones.FormatFH(xFecha) & "', "
                SQL = SQL & "Oper_Baja = '" & SqlTexto(oVariables.OperadorActual) & "', "
            End If
            SQL = SQL & "   Fecha_Ult_Modif = '" & oFunciones.FormatFH(xFecha) & "', "
            SQL = SQL & "   Oper_Ult_Modif = '" & SqlTexto(oVariables.OperadorActual) & "' "
            SQL = SQL & "FROM Call_Center_Pedido "
            SQL = SQL & "WHERE "
            SQL = SQL & "   Pd_Folio = '" & SqlTexto(sOrigen) & "' "
            oVariables.conexion.Execute(SQL)

            sFolioKey = oFunciones.Existe_Clave("Call_Center_Pedido",
                         "Pd_folio", sOrigen, "Sc_Cve_Sucursal")

            ' The log entry carries ESTADO- followed by the status received, under the branch read
            ' back for the origin folio.
            oFunciones.CallCenterLog(sFolioKey, oFunciones.GetCallCenterFolio(sFolioKey),
                 "PEDIDO ACTUALIZADO DESDE ORIGEN", "CALL_CENTER_PEDIDO", sOrigen, "ESTADO-" & sEstatus)

            ' Status PA skips the branch-folio record entirely.
            If sEstatus <> "PA" Then

                'VERIFICA SI EXISTE TABLA DE SUCURSALES 
                SQL = ""
                ' The table is looked up in sys.objects as a user table (type U). Databases
                ' without it skip the folio record instead of failing.
                SQL = SQL & "SELECT name FROM sys.objects WHERE name = 'Call_Center_Pedido_Folio_Sucursal' AND type = 'U'"
                rR = oVariables.conexion.Execute(SQL)

                If rR.EOF = False Then
                    rR = Nothing
                    SQL = ""
                    SQL = SQL & "SELECT "
                    SQL = SQL & "   Pd_Folio "
                    SQL = SQL & "FROM Call_Center_Pedido_Folio_Sucursal "
                    SQL = SQL & "WHERE "
                    SQL = SQL & "   Pd_Folio = '" & SqlTexto(sOrigen) & "' "

                    rR = oVariables.conexion.Execute(SQL)
                    ' One row per order: an existing row is overwritten with the new folios and
                    ' driver; otherwise a new row is inserted.
                    If rR.EOF = False Then

                        SQL = ""
                        SQL = SQL & "UPDATE Call_Center_Pedido_Folio_Sucursal SET "
                        SQL = SQL & "   Pds_Folio_Pedido = '" & SqlTexto(sFolio) & "', "
                        SQL = SQL & "   Pds_Folio_Comanda = '" & SqlTexto(sFolioComanda) & "', "
                        SQL = SQL & "   Pds_Chofer = '" & SqlTexto(sChofer) & "' "
                        SQL = SQL & "WHERE "
                        SQL = SQL & "   Pd_Folio = '" & SqlTexto(sOrigen) & "' "
                        oVariables.conexion.Execute(SQL)

                    Else
                        'INSERTA PEDIDO SUCURSAL 
                        SQL = ""
                        SQL = SQL & "INSERT INTO Call_Center_Pedido_Folio_Sucursal ( "
                        SQL = SQL & "   Pd_Folio, "
                        SQL = SQL & "   Pds_Folio_Pedido, "
                        SQL = SQL & "   Pds_Folio_Comanda, "
                        SQL = SQL & "   Pds_Chofer "
                        SQL = SQL & ")VALUES("

                        SQL = SQL & "   '" & SqlTexto(sOrigen) & "', "
                        SQL = SQL & "   '" & SqlTexto(sFolio) & "', "
                        SQL = SQL & "   '" & SqlTexto(sFolioComanda) & "', "
                        SQL = SQL & "   '" & SqlTexto(sChofer) & "') "

                        oVariables.conexion.Execute(SQL)

                    End If
                End If

            End If

            oVariables.conexion.CommitTrans()

        Catch ex As SqlException
            oVariables.conexion.RollbackTrans()
            sError = "Actualiza_Call_Center_Pedido_Origen();" & ex.Message
            Return False
        Catch ex As System.Exception
            oVariables.conexion.RollbackTrans()
            sError = "Actualiza_Call_Center_Pedido_Origen();" & ex.Message
            Return False
        End Try

        Return True

    End Function

    ''' <summary>
    ''' Searches for rooms whose type holds at least Adultos + Menores people and that have enough
    ''' free units on every night of the stay. It prices each such room and returns the matches as
    ''' numbered Registro elements. Failure is signalled by setting sError, which the caller checks;
    ''' the same text is also returned.
    ''' </summary>
    Private Function Get_Disponibilidad_Habitacion(ByVal oDocumento As XmlNode) As String

        'FECHA DE OCUPACION
        'FECHA DE INICIO 
        'FECHA DE FIN 
        'NUMERO DE ADULTOS 
        'NUMERO DE menores 

        'CANTIDAD DE HABITACIONES 

        Dim xRetorno As String

        Try

            Dim rR As New ADODB.Recordset
            Dim oHo As New hoteleriaPRO.Hoteleria
            Dim oEncabezado As XmlNode

            Dim _Fecha As Date
            Dim _FechaInicio As Date
            Dim _FechaFinal As Date

            Dim _Adultos As Long
            Dim _Menores As Long
            Dim _Habitaciones As Long
            Dim _Dias As Long

            Dim bOk As Boolean
            Dim bRetorno As Boolean

            Dim xFechaInicio As Date
            Dim xTarifaPersonaExtra As Double
            Dim xNumeroPersonasExtra As Double
            Dim xNumeroHabitaciones As Integer
            Dim xIncremento As Double
            Dim xMoneda As String
            Dim i As Integer
            Dim j As Integer

            Dim xRegistro As String
            Dim xTotalPorDia As Double
            Dim xPrecio As Double

            Dim xTipoCambio As Double
            Dim xMonedaTarifa As String

            oEncabezado = oDocumento.SelectSingleNode("Encabezado")
            _Fecha = CDate(oEncabezado("Fecha").InnerText)
            _FechaInicio = CDate(oEncabezado("FechaI").InnerText)
            _FechaFinal = CDate(oEncabezado("FechaF").InnerText)
            _Adultos = CLng(oEncabezado("Adultos").InnerText)
            _Menores = CLng(oEncabezado("Menores").InnerText)
            _Habitaciones = CLng(oEncabezado("Habitaciones").InnerText)

            ' A room count of 0 or less is read as 1.
            _Habitaciones = CInt(IIf(_Habitaciones <= 0, 1, _Habitaciones))
            ' A same-day stay is taken as one night.
            If _FechaInicio = _FechaFinal Then
                _FechaFinal = DateAdd(DateInterval.Day, 1, _FechaFinal)
            End If
            ' _Dias is the last loop index, one less than the number of nights. From day 10 to day
            ' 13, DateDiff is 3 and _Dias is 2, so days 10, 11 and 12 are checked but not the
            ' departure day. A same-day request becomes day 10 to 11, _Dias is 0, and only day 10
            ' is checked.
            _Dias = (DateDiff(DateInterval.Day, _FechaInicio, _FechaFinal) - 1)

            xNumeroHabitaciones = _Habitaciones

            SQL = ""
            SQL = SQL & "SELECT "
            SQL = SQL & "   Habitacion.Hb_Cve_Habitacion as Clave, "
            SQL = SQL & "   Habitacion.Hb_Descripcion as Descripcion, "
            SQL = SQL & "   Tipo_Habitacion.Th_Cve_Tipo_Habitacion as TipoClave, "
            SQL = SQL & "   Tipo_Habitacion.Th_Descripcion as TipoDescripcion,  "
            SQL = SQL & "   Area_Habitacion.Ah_Cve_Area_Habitacion as AreaClave, "
            SQL = SQL & "   Area_Habitacion.Ah_Descripcion as AreaDescripcion, "
            SQL = SQL & "   Grupo_Habitacion.Ghb_Cve_Grupo_Habitacion as GrupoClave, "
            SQL = SQL & "   Grupo_Habitacion.Ghb_Descripcion as GrupoDescripcion, "
            SQL = SQL & "   Tipo_Habitacion.Th_Num_Personas as NumPersonas, "
            SQL = SQL & "   Tipo_Habitacion.Th_Num_Personas_Maximo as NumPersonasMaximo, "
            SQL = SQL & "   DBO.GET_DESCRIPCION_AMPLIADA('TIPO_HABITACION',Tipo_Habitacion.Th_Cve_Tipo_Habitacion,'0001') AS Notas, "
            SQL = SQL & "   Producto.Pr_Moneda as Moneda "
            SQL = SQL & "FROM Habitacion "
            SQL = SQL & "   INNER JOIN Tipo_Habitacion ON Habitacion.Th_Cve_Tipo_Habitacion = Tipo_Habitacion.Th_Cve_Tipo_Habitacion "
            SQL = SQL & "   INNER JOIN Area_Habitacion ON Habitacion.Ah_Cve_Area_Habitacion = Area_Habitacion.Ah_Cve_Area_Habitacion "
            SQL = SQL & "   INNER JOIN Grupo_Habitacion ON Habitacion.Ghb_Cve_Grupo_Habitacion = Grupo_Habitacion.Ghb_Cve_Grupo_Habitacion "
            SQL = SQL & "   INNER JOIN Producto ON Tipo_Habitacion.Pr_Cve_Producto = Producto.Pr_Cve_Producto "
            SQL = SQL & "WHERE "
            SQL = SQL & "   Tipo_Habitacion.Es_Cve_Estado <> 'BA' AND "
            SQL = SQL & "   Habitacion.Es_Cve_Estado <> 'BA' AND "
            SQL = SQL & "   Area_Habitacion.Es_Cve_Estado <> 'BA' AND "
            SQL = SQL & "   Grupo_Habitacion.Es_Cve_Estado <> 'BA' AND "
            ' Capacity is filtered in SQL against the maximum occupancy of the room type, using
            ' adults and minors combined.
            SQL = SQL & "   Tipo_Habitacion.Th_Num_Personas_Maximo >= " & CStr(_Adultos + _Menores) & " "

            rR.Open(SQL, oVariables.conexion, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockReadOnly)

            xRegistro = ""
            xRetorno = ""
            xRetorno = xRetorno & " <Documento>"
            xRetorno = xRetorno & "  <Registros>"

            j = 0
            While Not rR.EOF

                xFechaInicio = _FechaInicio
                bOk = True

                For i = 0 To _Dias
                    ' A room is dropped as soon as one night has fewer free units than the number
                    ' of rooms requested.
                    If oHo.Get_Disponibilidad(xFechaInicio, 0, rR.Fields("Clave").Value.ToString, "", "") < xNumeroHabitaciones Then
                        bOk = False
                        Exit For
                    End If
                    xFechaInicio = DateAdd(DateInterval.Day, 1, xFechaInicio)
                Next

                If bOk Then
                    xMoneda = rR.Fields("Moneda").Value.ToString


                    ' The exchange rate is taken for the requested Fecha, not for the stay dates.
                    xTipoCambio = oFunciones.Get_Tipo_Cambio(xMoneda, _Fecha)

                    xTotalPorDia = 0

                    ' The price covers the whole stay window. xTarifaPersonaExtra and
                    ' xNumeroPersonasExtra start at 0 and go into the record with whatever values
                    ' they hold after this call.
                    xPrecio = oHo.Get_Precio_Temporada(rR.Fields("Clave").Value.ToString,
                                                       _FechaInicio, _FechaFinal,
                                                       CShort(_Adultos), CShort(_Menores), 0,
                                                       xTarifaPersonaExtra, xNumeroPersonasExtra,
                                                       xMoneda, _Fecha, xTipoCambio)

                    ' The TipoCambio attribute takes the component's TipoCambioTarifa, not the
                    ' rate read above.
                    xIncremento = oHo.TipoCambioTarifa
                    xMonedaTarifa = oHo.MonedaTarifa

                    ' Rooms without a positive price are left out even when they are free.
                    If xPrecio > 0 Then
                        j = j + 1
                        xRegistro = xRegistro & "<Registro" & CStr(j)
                        ' Stops before the last column, Moneda, which is written separately below,
                        ' so Clave through Notas are emitted as name='value' pairs.
                        For i = 0 To rR.Fields.Count - 2
                            xRegistro = xRegistro & "     " & rR.Fields(i).Name & "='" & rR.Fields(i).Value.ToString & "' "
                        Next
                        xRegistro = xRegistro & " Precio='" & CStr(xPrecio) & "' "
                        xRegistro = xRegistro & " PrecioPersonasExtra='" & CStr(xTarifaPersonaExtra) & "' "
                        xRegistro = xRegistro & " NumeroPersonasExtra='" & CStr(xNumeroPersonasExtra) & "'"
                        xRegistro = xRegistro & " Moneda='" & xMoneda & "'"
                        xRegistro = xRegistro & " TipoCambio='" & CStr(xIncremento) & "'"
                        xRegistro = xRegistro & "/>"
                    End If
                End If
                rR.MoveNext()
            End While

            bRetorno = True
            ' With no match, the list carries the no-rooms text. The caller still answers
            ' INFORMACION because sError stays empty.
            If xRegistro = "" Then
                xRegistro = "NO HAY HABITACIONES DISPONIBLES"
                bRetorno = False
            End If

            xRetorno = xRetorno & xRegistro
            xRetorno = xRetorno & "  </Registros>"
            xRetorno = xRetorno & " </Documento>"
            rR = Nothing

        Catch ex As SqlException
            sError = "Get_Disponibilidad_Habitacion();" + ex.Message
            Get_Disponibilidad_Habitacion = sError
            Exit Function
        Catch ex As System.Exception
            sError = "Get_Disponibilidad_Habitacion();" + ex.Message
            Get_Disponibilidad_Habitacion = sError
            Exit Function
        End Try

        Return xRetorno

    End Function

    ''' <summary>
    ''' Stores fuel loads. Each child of the Encabezado element is one load, and its attributes
    ''' become one row of Carga. All rows are inserted in one transaction, so any failure rolls back
    ''' every row of the document. Paso tracks which attribute or insert is being handled, for the
    ''' caller's error text.
    ''' </summary>
    Private Function Fuel_Control_Carga(ByVal oDocumento As XmlNode) As Boolean

        Paso = 20.1
        Dim dFecha As Date

        Dim nCarga As Double
        Dim nDias As Double
        Dim nDistancia As Double
        Dim xPrecio As Double
        Dim nKilometraje As Double
        Dim xRendimiento As Double
        Dim nLitros As Double
        Dim nLatitud As Double
        Dim nLongitud As Double
        Dim sUDID As String
        Dim i As Integer

        Dim Encabezados As XmlNodeList
        Dim Encabezado As XmlAttributeCollection

        Try

            oVariables.conexion.BeginTrans()

            Encabezados = Nothing
            ' A Documento with no child nodes commits an empty transaction and returns True. With
            ' children, Encabezado must exist or the next line throws.
            If oDocumento.ChildNodes.Count >= 1 Then

                'SI EL NODO TRAE DATOS
                Paso = 20.2
                Encabezados = oDocumento.SelectSingleNode("Encabezado").ChildNodes

                Paso = 20.3
                For i = 0 To Encabezados.Count - 1
                    Paso = 20.4
                    Encabezado = Encabezados.Item(i).Attributes
                    ' UDID and Fecha are required. A missing attribute makes Encabezado("...")
                    ' Nothing, and reading Value throws.
                    sUDID = Encabezado("UDID").Value
                    dFecha = CDate(Encabezado("Fecha").Value)

                    Paso = 20.5
                    ' An empty attribute compares equal to Nothing in Visual Basic string
                    ' comparison, so PrecioPorLitro="" is stored as 0 and "21.5" as 21.5. The
                    ' attribute itself must still be present.
                    xPrecio = CDbl(IIf(Encabezado("PrecioPorLitro").Value = Nothing, 0, Encabezado("PrecioPorLitro").Value))
                    Paso = 20.6
                    nCarga = CDbl(IIf(Encabezado("Carga").Value = Nothing, 0, Encabezado("Carga").Value))
                    Paso = 20.61
                    nKilometraje = CDbl(IIf(Encabezado("Kilometraje").Value = Nothing, 0, Encabezado("Kilometraje").Value))
                    Paso = 20.62
                    xRendimiento = CDbl(IIf(Encabezado("Rendimiento").Value = Nothing, 0, Encabezado("Rendimiento").Value))
                    Paso = 20.63
                    nLitros = CDbl(IIf(Encabezado("Litros").Value = Nothing, 0, Encabezado("Litros").Value))
                    Paso = 20.64
                    nDistancia = CDbl(IIf(Encabezado("DistanciaRecorrida").Value = Nothing, 0, Encabezado("DistanciaRecorrida").Value))
                    Paso = 20.65
                    nDias = CDbl(IIf(Encabezado("DiasTranscurridos").Value = Nothing, 0, Encabezado("DiasTranscurridos").Value))
                    Paso = 20.66
                    nLatitud = CDbl(IIf(Encabezado("Latitud").Value = Nothing, 0, Encabezado("Latitud").Value))
                    Paso = 20.67
                    nLongitud = CDbl(IIf(Encabezado("Longitud").Value = Nothing, 0, Encabezado("Longitud").Value))

                    Paso = 20.68
                    SQL = ""
                    SQL = SQL & "INSERT INTO Carga ("
                    SQL = SQL & "   Ca_Udid, "
                    SQL = SQL & "   Ca_Fecha, "
                    SQL = SQL & "   Ca_Precio_Por_Litro, "
                    SQL = SQL & "   Ca_Carga, "
                    SQL = SQL & "   Ca_Kilometraje, "
                    SQL = SQL & "   Ca_Rendimiento, "
                    SQL = SQL & "   Ca_Litros, "
                    SQL = SQL & "   Ca_Distancia_Recorrida, "
                    SQL = SQL & "   Ca_Dias_Transcurridos, "
                    SQL = SQL & "   Ca_Latitud, "
                    SQL = SQL & "   Ca_Longitud "
                    SQL = SQL & ")VALUES( "
                    SQL = SQL & "'" & SqlTexto(sUDID) & "', "
                    ' The date uses the local FormatFH, whose layout matches the YMD date format
                    ' set by Conexion.
                    SQL = SQL & "'" & FormatFH(dFecha) & "', "
                    ' The numbers go into the statement as text produced by CStr in the current
                    ' culture.
                    SQL = SQL & CStr(xPrecio) & ", "
                    SQL = SQL & CStr(nCarga) & ", "
                    SQL = SQL & CStr(nKilometraje) & ", "
                    SQL = SQL & CStr(xRendimiento) & ", "
                    SQL = SQL & CStr(nLitros) & ", "
                    SQL = SQL & CStr(nDistancia) & ", "
                    SQL = SQL & CStr(nDias) & ", "
                    SQL = SQL & CStr(nLatitud) & ", "
                    SQL = SQL & CStr(nLongitud) & ") "
                    Paso = 20.7
                    oVariables.conexion.Execute(SQL)
                    Paso = 20.8
                Next

            End If

            oVariables.conexion.CommitTrans()

        Catch ex As SqlException
            oVariables.Conexion.RollbackTrans()
            sError = "Fuel_Control_Carga();" & ex.Message
            Return False
        Catch ex As System.Exception
            oVariables.Conexion.RollbackTrans()
            sError = "Fuel_Control_Carga();" & ex.Message
            Return False
        End Try


        Return True

    End Function

    ''' <summary>
    ''' HH is the 24-hour clock, so a time of 3:05:09 PM is written as 15:05:09.
    ''' </summary>
    Private Function FormatFH(ByVal xFecha As Date) As String

        'Devuelve una fecha en formato de base de datos ( YYYY-MM-DD HH:mm:ss )
        FormatFH = Format(xFecha, "yyyy-MM-dd HH:mm:ss")

    End Function

    ''' <summary>
    ''' Returns the next key for a catalogue, taken from oFunciones.GetDBKey_Catalogo. The catalogue
    ''' and its key field are named in the child elements Catalogo and Clave, with optional
    ''' Parametros. Unlike ObtieneConsecutivo and GetAutoClave, it reads elements rather than
    ''' attributes and checks that they exist before reading them.
    ''' </summary>
    <WebMethod(Description:="Obtiene consecutivo de catalogos en servidor principal (17/dic/2014)")>
    Public Function GetFolioCatalogo(ByVal DOCUMENTO As String) As String

        Try

            If DOCUMENTO.Trim() = "" Then
                nError = 602
                Return Respuesta("DEBE ENVIAR UN DOCUMENTO EN FORMATO XML", eTipoMensaje.tError, nError)
            End If

            'VALIDAMOS QUE EL DOCUMENTO SEA UN XML 
            oXml = New XmlDocument
            oXml.LoadXml(DOCUMENTO)

            ' A missing root, Catalogo or Clave element returns an error whose Numero is whatever
            ' nError holds at that moment.
            If oXml.SelectSingleNode("Documento") Is Nothing Then
                Return Respuesta("FALTA EL NODO DOCUMENTO", eTipoMensaje.tError, nError)
            End If

            'OBTENEMOS EL NODO DOCUMENTO
            Dim oDocumento As XmlNode
            Dim Attr As XmlAttributeCollection
            oDocumento = oXml.SelectSingleNode("Documento")
            Attr = oDocumento.Attributes

            Dim sUsuario As String
            Dim sPassword As String
            Dim sCatalogo As String
            Dim sClave As String
            Dim sParametros As String

            sUsuario = Attr("Usuario").Value
            sPassword = Attr("Password").Value

            If oDocumento("Catalogo") Is Nothing Then
                Return Respuesta("EL NODO <Documento><Catalogo></Catalogo></Documento> ES OBLIGATORIO EN LA SOLICITUD", eTipoMensaje.tError, nError)
            End If

            If oDocumento("Clave") Is Nothing Then
                Return Respuesta("EL NODO <Documento><Clave></Clave></Documento> ES OBLIGATORIO EN LA SOLICITUD", eTipoMensaje.tError, nError)
            End If

            sParametros = ""
            If oDocumento("Parametros") IsNot Nothing Then
                sParametros = oDocumento("Parametros").InnerText
            End If
            sCatalogo = oDocumento("Catalogo").InnerText
            sClave = oDocumento("Clave").InnerText

            If Trim(sCatalogo) = "" Then
                nError = 604
                Return Respuesta("DEBE ENVIAR EL NOMBRE DEL CATALOGO", eTipoMensaje.tError, nError)
            End If

            ' A blank catalogue and a blank key field both report 604 and are told apart only by
            ' the message.
            If Trim(sClave) = "" Then
                nError = 604
                Return Respuesta("DEBE ENVIAR EL NOMBRE DEL CAMPO CLAVE DEL CATALOGO", eTipoMensaje.tError, nError)
            End If

            'ABRIMOS UNA CONEXION
            If Not Conexion() Then Return Respuesta(sError, eTipoMensaje.tError)
            If Not LogIn(sUsuario, sPassword) Then Return Respuesta(sError, eTipoMensaje.tError)
            sLog = sLog & "Conexion OK" & vbCrLf

            Dim xConsecutivo As String
            xConsecutivo = oFunciones.GetDBKey_Catalogo(sCatalogo, sClave, sParametros).ToString
            If xConsecutivo = "" Then
                nError = 605
                Return Respuesta("IMPOSIBLE OBTENER CONSECUTIVO" & vbCrLf & oFunciones.Error, eTipoMensaje.tError, nError)
            Else
                Return Respuesta(xConsecutivo, eTipoMensaje.tInformacion)
            End If

        Catch ex As System.Exception
            nError = 1
            sError = Respuesta(ex.Message & vbCrLf & "LOG: " & sLog, eTipoMensaje.tError, nError)
            Return sError
        End Try

    End Function

    ''' <summary>
    ''' Selects the envelope Respuesta builds: tError gives status RECHAZADO, and the other two give
    ''' ACEPTADO.
    ''' </summary>
    Private Enum eTipoMensaje
        tError = 0
        tAdvertencia = 1
        tInformacion = 2
    End Enum

    Private Sub Documento_Disposed(sender As Object, e As EventArgs) Handles Me.Disposed

    End Sub
End Class
