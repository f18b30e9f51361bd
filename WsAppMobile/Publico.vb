Imports ADODB
Module Publico

    'El estado de la sesion es de cada hilo: dos peticiones al mismo tiempo no se lo pisan
    <ThreadStatic> Public oVariables As Object
    <ThreadStatic> Public oConexion As Connection
    ''' <summary>
    ''' Holds the text of the last statement built by any method here. Each method overwrites it
    ''' before executing, so it reflects only the most recent query on this thread.
    ''' </summary>
    <ThreadStatic> Public SQL As String
    ''' <summary>
    ''' nError and sError together report the outcome of the last call. Methods set a code and
    ''' message on failure. The three list methods also set 3001 with a row count, or 3002 with
    ''' "EOF", on success. Values left by one call stay on the thread until a later call overwrites
    ''' them.
    ''' </summary>
    <ThreadStatic> Public sError As String
    <ThreadStatic> Public nError As Long
    ''' <summary>
    ''' Name of the security database, copied from the variables object at the end of a successful
    ''' Conexion. segLogon, PermisoMenu and GetIDEmpresa prefix their tables with it, so they must
    ''' run after Conexion on the same thread.
    ''' </summary>
    <ThreadStatic> Public scnBaseSeguridad As String
    ''' <summary>
    ''' Company key found by GetIDEmpresa during ERP_Login. PermisoMenu filters permission rows by
    ''' it.
    ''' </summary>
    <ThreadStatic> Public sEmpresaActual As String
    ''' <summary>
    ''' Upper-cased operator login set by segLogon and used by PermisoMenu to reach the operator's
    ''' profile.
    ''' </summary>
    <ThreadStatic> Public sOperadorActual As String
    ''' <summary>
    ''' Step marker updated before each stage of Conexion and Listar_Bases and appended to the
    ''' generic error message, so a text like "Conexion(6.04)" points at the Conectar call.
    ''' </summary>
    <ThreadStatic> Private Paso As Single
    ''' <summary>
    ''' Trace text rebuilt from empty on each Conexion or Listar_Bases call, with one line appended
    ''' per completed stage.
    ''' </summary>
    <ThreadStatic> Private sLog As String
    ''' <summary>
    ''' Creates the per-thread variables object, starts it and connects it to Server, checks that
    ''' BaseApp exists there as a database, selects it and fixes the session language and date
    ''' format. Returns True only when every stage passes; on False, nError and sError describe the
    ''' stage that stopped it. Must succeed before ERP_Login or any query method on the same thread.
    ''' </summary>
    Public Function Conexion(Server As String, BaseApp As String) As Boolean

        ' Declared outside Try so the generic error message can include it; it shows 0 when the
        ' failure came before Timer was read.
        Dim SesionID As Long

        'Traza de acciones
        sError = "" : sLog = ""

        Try

            Paso = 6.01
            ' Each call creates a new late-bound COM object and replaces any object left on this
            ' thread, so every member used below is resolved at run time.
            oVariables = CreateObject("variablesPRO.Variables")
            sLog = sLog & "Crea variablesPro.dll OK" & vbNewLine

            '------------------------------------------------------------------------------------------------------------------
            'Iniciar Variables Pro
            '------------------------------------------------------------------------------------------------------------------
            Paso = 6.02
            oVariables.Sistema = "Management Pro"
            oVariables.Version = "1.000.000"
            sLog = sLog & "Fija sistema y version OK" & vbNewLine

            'Cargar
            Paso = 6.03
            ' The server goes in as a command-line style argument. A False result leaves the
            ' reason in ErrDescripcion, which is copied into sError.
            If Not oVariables.Iniciar(" /SERVER:" & Server, "", True) Then
                nError = 617
                sError = "Conexion(oVariables.Iniciar); IMPOSIBLE INICIAR [" & oVariables.ErrDescripcion & "]"
                Return False
            End If
            sLog = sLog & "Iniciar variablesPro OK" & vbNewLine

            ' Stored on the connection property after Iniciar and before Conectar opens the
            ' connection.
            oVariables.Conexion_Server = Server

            Paso = 6.04
            If Not oVariables.Conectar(True) Then
                nError = 617
                sError = "Conexion(oVariables.Conectar); IMPOSIBLE CONECTAR [" & oVariables.ErrDescripcion & "]"
                Return False
            End If
            sLog = sLog & "Conectar variablesPro OK" & vbNewLine

            '----------------------------------------------------------------------------------------

            Paso = 6.05
            ' State 1 is the ADODB open state. Any other value is treated as a failed connection
            ' even when Conectar returned True.
            If oVariables.Conexion.State <> 1 Then
                nError = 617
                sError = "Conexion(State); ESTADO DE CONEXION INCORRECTA  [" & oVariables.ErrDescripcion & "]"
                Return False
            Else
                sLog = sLog & "Variables.Conexion.State=" & oVariables.Conexion.State & " OK" & vbNewLine
            End If

            Paso = 6.06
            ' Checked only once the connection is open. The log line records the database the
            ' connection started on, before the switch to BaseApp further down.
            If BaseApp = "" Then
                nError = 618
                sError = "Conexion(); NO SE ESPECIFICO LA EMPRESA"
                Return False
            Else
                sLog = sLog & "Variables.Conexion.DefaulBaseDatos=" & oVariables.BaseActual & " OK" & vbNewLine
            End If

            'Validar que la empresa exista
            SQL = "SELECT NULL FROM SYS.databases WHERE name = '" & Replace(BaseApp, "'", "''") & "'"
            ' Existence test only: the query selects NULL, so any row means a database with that
            ' name exists. Single quotes are doubled, so a name like O'Brien is sent as
            ' 'O''Brien'.
            Dim oRs As New ADODB.Recordset
            oRs = oVariables.Conexion.Execute(SQL)
            If oRs.EOF Then
                nError = 103
                sError = "La base de datos: " & BaseApp & " no existe en el servidor o tiene otro nombre asignado. " & vbNewLine & "Contacte al administrador del sistema para verificar en el servidor: " & Server
                ' This path closes and releases the variables object without stamping a logout.
                ' Exit Function returns the default False, so Conexion must run again before any
                ' other call.
                Cerrar_Conexion(False)
                Exit Function
            End If

            Paso = 6.07
            sLog = sLog & "Cambiando empresa: " & BaseApp & vbNewLine
            ' Assigned only after the existence check, so BaseActual always names a database found
            ' in SYS.databases.
            oVariables.BaseActual = BaseApp
            sLog = sLog & "Cambia la empresa OK" & vbNewLine

            ' Timer gives the seconds since midnight as a Single, and assigning it to a Long
            ' rounds it: 3600.25 becomes 3600. Two sessions started within the same second get the
            ' same value.
            SesionID = Timer
            sLog = sLog & "SessionID:" & SesionID

            Paso = 6.08
            oVariables.SessionID = SesionID
            sLog = sLog & "Envia sessionID OK" & vbNewLine

            Paso = 6.09
            ' These two SET statements apply to the connection session. YMD makes year-first date
            ' literals, such as those from FormatF and FormatFH, read in that order.
            oVariables.Conexion.Execute("SET LANGUAGE us_english")
            sLog = sLog & "Cambia lenguaje OK" & vbNewLine

            Paso = 6.1
            oVariables.Conexion.Execute("SET DATEFORMAT YMD")
            sLog = sLog & "Cambia formato de fechaOK" & vbNewLine

            Paso = 6.11
            ' Read last, so scnBaseSeguridad is refreshed only when every earlier stage succeeded;
            ' otherwise it keeps whatever value it had on this thread.
            scnBaseSeguridad = oVariables.BaseSeguridad

            Return True

        Catch s As SqlClient.SqlException
            ' Both handlers return False with code 100. Only the generic one adds the step,
            ' company and session to the message.
            nError = 100
            sError = "Conexion() - " & s.Message & vbNewLine & "ERROR INTERNO DEL SISTEMA."
            Return False
        Catch ex As Exception
            nError = 100
            sError = "Conexion(" & Paso & ") - " & ex.Message & vbNewLine & "Empresa:" & BaseApp & vbNewLine & "SessionID:" & SesionID
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Opens its own connection on Server the same way Conexion does, reads the company list from
    ''' the security database ordered by description, then closes the connection before returning.
    ''' It returns an empty list with 3002 when there are no rows, and Nothing on any failure, so
    ''' callers must test for Nothing separately from Count = 0. Conexion is needed afterwards
    ''' before any other call.
    ''' </summary>
    Public Function Listar_Bases(Server As String) As List(Of Clases.Base)
        Dim lstRecords As New List(Of Clases.Base)

        'Traza de acciones
        sError = "" : sLog = ""

        Dim SesionID As Long

        Try

            Paso = 6.01
            oVariables = Nothing

            oVariables = CreateObject("variablesPRO.Variables")
            sLog = sLog & "Crea variablesPro.dll OK" & vbNewLine

            Paso = 6.02
            oVariables.Sistema = "Management Pro"
            oVariables.Version = "1.000.000"
            sLog = sLog & "Fija sistema y version OK" & vbNewLine

            Paso = 6.03
            If Not oVariables.Iniciar(" /SERVER:" & Server, "", True) Then
                nError = 617
                sError = "Listar_Bases(oVariables.Iniciar); IMPOSIBLE INICIAR [" & oVariables.ErrDescripcion & "]"
                Return Nothing
            End If
            sLog = sLog & "Iniciar variablesPro OK" & vbNewLine

            oVariables.Conexion_Server = Server

            Paso = 6.04
            If Not oVariables.Conectar(True) Then
                nError = 617
                sError = "Listar_Bases(oVariables.Conectar); IMPOSIBLE CONECTAR [" & oVariables.ErrDescripcion & "]"
                Return Nothing
            End If
            sLog = sLog & "Conectar variablesPro OK" & vbNewLine

            '----------------------------------------------------------------------------------------

            Paso = 6.05
            If oVariables.Conexion.State <> 1 Then
                nError = 617
                sError = "Listar_Bases(Conexion.State); ESTADO DE CONEXION INCORRECTA  [" & oVariables.ErrDescripcion & "]"
                Return Nothing
            Else
                sLog = sLog & "Variables.Conexion.State=" & oVariables.Conexion.State & " OK" & vbNewLine
            End If

            ' Same Timer-based value as in Conexion, but here no company database is selected
            ' first.
            SesionID = Timer
            sLog = sLog & "SessionID:" & SesionID

            Paso = 6.08
            oVariables.SessionID = SesionID
            sLog = sLog & "Envia sessionID OK" & vbNewLine

            Paso = 6.09
            oVariables.Conexion.Execute("SET LANGUAGE us_english")
            sLog = sLog & "Cambia lenguaje OK" & vbNewLine

            Paso = 6.1
            oVariables.Conexion.Execute("SET DATEFORMAT YMD")
            sLog = sLog & "Cambia formato de fechaOK" & vbNewLine

            ' The security database name comes straight from the variables object rather than
            ' scnBaseSeguridad, because this path never runs Conexion.
            SQL = "SELECT * FROM " & oVariables.BaseSeguridad & "..Empresas ORDER BY Descripcion"
            Dim oRsEmp As New ADODB.Recordset
            oRsEmp = oVariables.Conexion.Execute(SQL)

            While oRsEmp.EOF = False
                ' Only Descripcion is kept. These are the values GetIDEmpresa matches against when
                ' ERP_Login receives one of them as sDataBase.
                lstRecords.Add(New Clases.Base() With {.Nombre = oRsEmp.Fields("Descripcion").Value.ToString})
                oRsEmp.MoveNext()
            End While
            oRsEmp = Nothing

            ' Closed with False because no login row exists to stamp. This runs before the count
            ' check, so both the empty and the found result leave oVariables as Nothing.
            Cerrar_Conexion(False)

            If lstRecords.Count = 0 Then
                nError = 3002
                sError = "EOF"
            Else
                nError = 3001
                sError = "(" & lstRecords.Count.ToString & ") REGISTROS ENCONTRADOS"
            End If

            Return lstRecords

        Catch s As SqlClient.SqlException
            ' Cerrar_Conexion swallows its own errors, so closing here cannot replace the message
            ' set next.
            Cerrar_Conexion(False)
            nError = 101
            sError = "Listar_Bases(); " & s.Message & "ERROR INTERNO DEL SISTEMA."
            Return Nothing
        Catch ex As Exception
            Cerrar_Conexion(False)
            nError = 100
            sError = "Listar_Bases(" & Paso & ");" & ex.Message & vbNewLine & "Empresa:Empresas" & vbNewLine & "SessionID:" & SesionID
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' When Login is True, stamps the exit time on the LOGIN row identified by oVariables.LoginId.
    ''' It then closes the ADODB connection and releases the variables object. Every exception
    ''' inside is swallowed, which lets error paths call it freely.
    ''' </summary>
    Public Sub Cerrar_Conexion(Optional Login As Boolean = True)
        Try

            If Login Then
                ' Uses the LoginId stored by ERP_Login; callers that never logged in pass False.
                SQL = "UPDATE LOGIN SET Lg_Fecha_Salida = getdate() WHERE Lg_Folio = '" & oVariables.LoginId & "' "
                oVariables.Conexion.Execute(SQL)
            End If

            ' After this block oVariables is Nothing on this thread, and every query method needs
            ' a fresh Conexion.
            If Not oVariables Is Nothing Then
                If Not oVariables.Conexion Is Nothing Then oVariables.Conexion.Close()
                oVariables = Nothing
            End If

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Authenticates the operator, resolves the company key from its description, requires
    ''' permission on menu "0000", records a row in Login and, when Menu is given, checks that menu
    ''' too. Requires a successful Conexion on the same thread. Returns True only when all checks
    ''' pass; on False, nError and sError come from the step that failed.
    ''' </summary>
    Public Function ERP_Login(sUser As String, sPassword As String, sDataBase As String, Optional Menu As String = "") As Boolean

        Try

            ' Cleared so the nError = 0 tests below can tell a message already set by a called
            ' method from a plain refusal.
            nError = 0
            Dim LoginKey As String

            If segLogon(sUser, sPassword) Then

                'Buscar IDEmpresa
                sEmpresaActual = GetIDEmpresa(sDataBase)
                ' GetIDEmpresa returns "" for an unknown description, and the permission check
                ' then searches with an empty company key.
                oVariables.EmpresaActual = sEmpresaActual

                ' PermisoMenu clears nError on entry and sets it only when its query throws. A
                ' nonzero code here therefore keeps that exception message instead of the
                ' permission one.
                If Not PermisoMenu("0000") Then
                    If nError = 0 Then
                        nError = 104
                        sError = "Ud. no tiene permiso para accesar a esta empresa!"
                    End If
                    Return False
                End If

                'Obtener ID de Login
                LoginKey = GetDBKey("LOGIN", 10)
                ' GetDBKey has already set nError and sError when it returns "".
                If LoginKey = "" Then Return False

                ' Lg_Equipo gets a fixed label and Lg_IP an empty string. Only the user name has
                ' its quotes doubled, since the key is numeric text from GetDBKey.
                SQL = ""
                SQL = SQL & "INSERT INTO Login( "
                SQL = SQL & "Lg_Folio,"
                SQL = SQL & "Lg_Equipo,"
                SQL = SQL & "Lg_IP,"
                SQL = SQL & "Lg_Usuario,"
                SQL = SQL & "Lg_Fecha_Entrada,"
                SQL = SQL & "Lg_Version"
                SQL = SQL & ")VALUES ("
                SQL = SQL & "'" & LoginKey & "',"
                SQL = SQL & "'" & "WsAppMobile" & "',"
                SQL = SQL & "'" & "" & "',"
                SQL = SQL & "'" & Replace(sUser, "'", "''") & "',"
                SQL = SQL & "GETDATE(),"
                SQL = SQL & "'" & "1.000.000" & "')"
                oVariables.Conexion.Execute(SQL)
                ' Stored after the insert so that a later Cerrar_Conexion(True) updates this row's
                ' exit time.
                oVariables.LoginId = LoginKey

                ' Runs after the Login row is written, so a refused menu still leaves a login
                ' record with LoginId set.
                If Menu <> "" Then
                    If Not PermisoMenu(Menu) Then
                        If nError = 0 Then
                            nError = 104
                            sError = "Ud. no tiene permiso para accesar a la transacción: " & Menu & " !"
                        End If
                        Return False
                    End If
                End If

            Else
                If nError = 0 Then
                    nError = 104
                    sError = ""
                End If
                Return False
            End If

            Return True

        Catch ex As Exception
            nError = 100
            sError = "ERP_Login(); " & ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Returns products whose description contains sProducto anywhere, excluding type '99', sorted
    ''' by description. An empty sProducto builds LIKE '%%' and matches every product with a
    ''' non-null description, while "tor" would match both "Tornillo" and "Motor". Requires a
    ''' connection from Conexion; a Nothing result means failure, and the connection has been
    ''' closed.
    ''' </summary>
    Public Function Listar_Productos(sProducto As String) As List(Of Clases.Producto)
        Dim oRs As ADODB.Recordset
        Dim lstRecords As New List(Of Clases.Producto)
        Try

            SQL = ""
            SQL = SQL & "SELECT "
            SQL = SQL & "   Pr_Cve_Producto as CLAVE, "
            SQL = SQL & "   Pr_Descripcion as DESCRIPCION, "
            SQL = SQL & "   Pr_Barras as CODIGOBARRAS "
            SQL = SQL & "FROM Producto "
            SQL = SQL & "WHERE "
            SQL = SQL & "   Pr_Tipo_Producto <> '99' AND "
            SQL = SQL & "   Pr_Descripcion LIKE '%" & Replace(sProducto, "'", "''") & "%' "
            SQL = SQL & "ORDER BY Pr_Descripcion ASC "

            oRs = New ADODB.Recordset
            oRs = oVariables.Conexion.Execute(SQL)

            ' Each row becomes one Producto, with fields read through the aliases given in the
            ' SELECT.
            While oRs.EOF = False
                lstRecords.Add(New Clases.Producto With {
                    .Clave = oRs.Fields("CLAVE").Value.ToString,
                    .Descripcion = oRs.Fields("DESCRIPCION").Value.ToString,
                    .CodigoBarras = oRs.Fields("CODIGOBARRAS").Value.ToString
                })
                oRs.MoveNext()
            End While
            oRs = Nothing

            ' Same status convention as Listar_Bases: 3002 "EOF" for none, 3001 with the count
            ' otherwise, and the list is returned in both cases.
            If lstRecords.Count = 0 Then
                nError = 3002
                sError = "EOF"
            Else
                nError = 3001
                sError = "(" & lstRecords.Count.ToString & ") REGISTROS ENCONTRADOS"
            End If

            Return lstRecords

        Catch s As SqlClient.SqlException
            Cerrar_Conexion(False)
            nError = 101
            sError = "Listar_Productos(); " & s.Message & "ERROR INTERNO DEL SISTEMA."
            Return Nothing
        Catch ex As Exception
            Cerrar_Conexion(False)
            nError = 100
            sError = "Listar_Productos();" & ex.Message
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Returns the product with key CveProducto, along with the names of its category, department,
    ''' brand, line, family and subfamily, and its stock per branch and warehouse. A product lacking
    ''' a match in any of the six joined tables yields no row, so the result is empty with 3002.
    ''' Failure returns Nothing and closes the connection.
    ''' </summary>
    Public Function Get_Disponibilidad(CveProducto As String) As List(Of Clases.Disponibilidad)
        Dim oRs As ADODB.Recordset
        Dim oRs2 As ADODB.Recordset
        Dim lstDisponibilidad As New List(Of Clases.Disponibilidad)

        Dim lstExist As New List(Of Clases.Existencia)
        Try

            SQL = ""
            SQL = SQL & "SELECT "
            SQL = SQL & "   Producto.Pr_Cve_Producto, "
            SQL = SQL & "   Producto.Pr_Descripcion, "
            SQL = SQL & "   Categoria.Ct_Cve_Categoria, "
            SQL = SQL & "   Categoria.Ct_Descripcion, "
            SQL = SQL & "   Departamento.Dp_Cve_Departamento, "
            SQL = SQL & "   Departamento.Dp_Descripcion, "
            SQL = SQL & "   Marca.Mr_Cve_Marca, "
            SQL = SQL & "   Marca.Mr_Descripcion, "
            SQL = SQL & "   Linea.Ln_Cve_Linea, "
            SQL = SQL & "   Linea.Ln_Descripcion, "
            SQL = SQL & "   Familia.Fm_Cve_Familia, "
            SQL = SQL & "   Familia.Fm_Descripcion, "
            SQL = SQL & "   SubFamilia.Sf_Cve_SubFamilia, "
            SQL = SQL & "   SubFamilia.Sf_Descripcion, "
            SQL = SQL & "   Producto.Pr_Unidad_Control_1 "
            SQL = SQL & "FROM Producto "
            SQL = SQL & "   INNER JOIN Categoria ON Producto.Ct_Cve_Categoria = Categoria.Ct_Cve_Categoria "
            SQL = SQL & "   INNER JOIN Departamento ON Producto.Dp_Cve_Departamento = Departamento.Dp_Cve_Departamento "
            SQL = SQL & "   INNER JOIN Marca ON Producto.Mr_Cve_Marca = Marca.Mr_Cve_Marca "
            SQL = SQL & "   INNER JOIN Linea ON Producto.Ln_Cve_Linea = Linea.Ln_Cve_Linea "
            SQL = SQL & "   INNER JOIN Familia ON Producto.Fm_Cve_Familia = Familia.Fm_Cve_Familia "
            SQL = SQL & "   INNER JOIN SubFamilia ON Producto.Sf_Cve_SubFamilia = SubFamilia.Sf_Cve_SubFamilia "
            SQL = SQL & "WHERE "
            SQL = SQL & "Pr_Cve_Producto = '" & Replace(CveProducto, "'", "''") & "' "

            oRs = New ADODB.Recordset
            oRs = oVariables.Conexion.Execute(SQL)

            ' One Disponibilidad is added per product row. The stock query below depends only on
            ' CveProducto, not on the current row.
            While oRs.EOF = False

                SQL = ""
                SQL = SQL & "SELECT "
                SQL = SQL & "   Existencia.Sc_Cve_Sucursal, "
                SQL = SQL & "   Sucursal.Sc_Descripcion, "
                SQL = SQL & "   Existencia.Al_Cve_Almacen, "
                SQL = SQL & "   Almacen.Al_Descripcion, "
                SQL = SQL & "   Ex_Cantidad_Control_1 as Control1, "
                SQL = SQL & "   Ex_Unidad_Control_1 as UControl1, "
                SQL = SQL & "   Ex_Cantidad_Control_2 as Control2, "
                SQL = SQL & "   Ex_Unidad_Control_2 as UControl2, "
                SQL = SQL & "   Ex_Costo_Promedio as Costo_Prom, "
                SQL = SQL & "   Ex_Importe_Costo as Imp_Costo, "
                SQL = SQL & "   Ex_Ultimo_Costo as Ult_Costo "
                SQL = SQL & "FROM Existencia "
                SQL = SQL & "   INNER JOIN Sucursal ON Existencia.Sc_Cve_Sucursal = Sucursal.Sc_Cve_Sucursal "
                ' Almacen is joined on both the branch and the warehouse key, so a warehouse is
                ' identified by the pair.
                SQL = SQL & "   INNER JOIN Almacen ON Existencia.Sc_Cve_Sucursal = Almacen.Sc_Cve_Sucursal AND Existencia.Al_Cve_Almacen = Almacen.Al_Cve_Almacen "
                SQL = SQL & "WHERE "
                SQL = SQL & "   Existencia.Pr_Cve_Producto = '" & Replace(CveProducto, "'", "''") & "' "
                SQL = SQL & "ORDER BY Sc_Cve_Sucursal, Al_Cve_Almacen "
                oRs2 = New ADODB.Recordset
                oRs2 = oVariables.Conexion.Execute(SQL)

                While oRs2.EOF = False
                    ' Cantidad takes the first control quantity, converted to text.
                    lstExist.Add(New Clases.Existencia() With {
                        .SucursalCve = oRs2.Fields("Sc_Cve_Sucursal").Value.ToString,
                        .SucursalDesc = oRs2.Fields("Sc_Descripcion").Value.ToString,
                        .AlmacenCve = oRs2.Fields("Al_Cve_Almacen").Value.ToString,
                        .AlmacenDesc = oRs2.Fields("Al_Descripcion").Value.ToString,
                        .Cantidad = oRs2.Fields("Control1").Value.ToString
                    })
                    oRs2.MoveNext()
                End While
                oRs2 = Nothing

                ' Existecia receives lstExist, which is filled before the header fields are read.
                lstDisponibilidad.Add(New Clases.Disponibilidad() With {
                    .Clave = oRs.Fields("Pr_Cve_Producto").Value.ToString,
                    .Descripcion = oRs.Fields("Pr_Descripcion").Value.ToString,
                    .CategoriaCve = oRs.Fields("Ct_Cve_Categoria").Value.ToString,
                    .CategoriaDesc = oRs.Fields("Ct_Descripcion").Value.ToString,
                    .DepartamentoCve = oRs.Fields("Dp_Cve_Departamento").Value.ToString,
                    .DepartamentoDesc = oRs.Fields("Dp_Descripcion").Value.ToString,
                    .MarcaCve = oRs.Fields("Mr_Cve_Marca").Value.ToString,
                    .MarcaDesc = oRs.Fields("Mr_Descripcion").Value.ToString,
                    .LineaCve = oRs.Fields("Ln_Cve_Linea").Value.ToString,
                    .LineaDesc = oRs.Fields("Ln_Descripcion").Value.ToString,
                    .FamiliaCve = oRs.Fields("Fm_Cve_Familia").Value.ToString,
                    .FamiliaDesc = oRs.Fields("Fm_Descripcion").Value.ToString,
                    .SubfamiliaCve = oRs.Fields("Sf_Cve_Subfamilia").Value.ToString,
                    .SubfamiliaDesc = oRs.Fields("Sf_Descripcion").Value.ToString,
                    .Unidad = oRs.Fields("Pr_Unidad_Control_1").Value.ToString,
                    .Existecia = lstExist
                })
                oRs.MoveNext()
            End While
            oRs = Nothing

            If lstDisponibilidad.Count = 0 Then
                nError = 3002
                sError = "EOF"
            Else
                nError = 3001
                sError = "(" & lstDisponibilidad.Count.ToString & ") REGISTROS ENCONTRADOS"
            End If

            Return lstDisponibilidad

        Catch s As SqlClient.SqlException
            Cerrar_Conexion(False)
            nError = 101
            sError = "Get_Disponibilidad(); " & s.Message & "ERROR INTERNO DEL SISTEMA."
            Return Nothing
        Catch ex As Exception
            Cerrar_Conexion(False)
            nError = 100
            sError = "Get_Disponibilidad();" & ex.Message
            Return Nothing
        End Try

    End Function

#Region "Funciones privadas"

    ''' <summary>
    ''' Looks up Login in Operadores of the security database and compares the stored key with
    ''' oVariables.Encrypt(Password). On a match it loads the operator's name, zone, branch,
    ''' warehouse, profile and access level into the variables object. Returns False with 2202 for
    ''' an unknown operator, 2203 for a key mismatch, and 101 or 100 on exceptions.
    ''' </summary>
    Private Function segLogon(Login As String, Password As String) As Boolean
        nError = 0
        sError = ""

        Try
            Dim ClaveEnc As String
            Dim Sucursales() As String

            'Encriptar el password 
            ClaveEnc = oVariables.Encrypt(Password)

            'Algoritmo de validación 
            SQL = ""
            SQL = SQL & "SELECT Nombre, Zona, Sucursal, Almacen, EasyAccess, Idioma, Clave "
            SQL = SQL & "FROM " & scnBaseSeguridad & "..Operadores "
            SQL = SQL & "WHERE Operador = '" & Replace(Login, "'", "''") & "' "

            Dim oRs As New ADODB.Recordset
            oRs = oVariables.Conexion.Execute(SQL)

            If oRs.EOF Then
                nError = 2202
                sError = "EL OPERADOR NO EXISTE"
                Return False
            End If

            ' Compared as text, so a match depends on Encrypt producing exactly the form stored in
            ' Clave.
            If oRs.Fields("Clave").Value.ToString <> ClaveEnc Then
                nError = 2203
                sError = "LA CONTRASEÑA ESPECIFICADA ES INCORRECTA"
                Return False
            End If

            ' Stored upper-cased, so PermisoMenu and the profile query below search with the
            ' upper-case form.
            sOperadorActual = UCase(Login)
            oVariables.PasswordActual = Password
            oVariables.OperadorActual = sOperadorActual
            oVariables.NombreOperador = oRs.Fields("Nombre").Value.ToString
            oVariables.ZonaActual = oRs.Fields("Zona").Value.ToString

            'SUCURSAL
            If Trim(oRs.Fields("Sucursal").Value.ToString) <> "" Then
                ' Sucursal may hold a comma list, and only the first entry becomes the current
                ' branch: "01,02,05" gives "01". A blank value leaves the branch empty.
                Sucursales = Split(oRs.Fields("Sucursal").Value.ToString, ",")
                oVariables.SucursalActual = Sucursales(0)
            Else
                oVariables.SucursalActual = ""
            End If

            'Asignar Almacen
            oVariables.AlmacenActual = oRs.Fields("Almacen").Value.ToString

            SQL = ""
            SQL = SQL & "SELECT Perfiles.Clave, Perfiles.Nivel "
            SQL = SQL & "FROM " & scnBaseSeguridad & "..Perfiles Perfiles "
            SQL = SQL & "INNER JOIN " & scnBaseSeguridad & "..Operadores Operadores ON Perfiles.Clave = Operadores.Perfil "
            SQL = SQL & "WHERE Operadores.Operador = '" & Replace(sOperadorActual, "'", "''") & "' "

            Dim oRsPer As New ADODB.Recordset
            oRsPer = oVariables.Conexion.Execute(SQL)

            ' Defaults set before the profile lookup, so an operator without a matching profile
            ' keeps an empty profile and level 1.
            oVariables.PerfilActual = ""
            oVariables.NivelAcceso = 1
            If Not oRsPer.EOF Then
                oVariables.PerfilActual = oRsPer.Fields("Clave").Value.ToString
                ' CInt raises on a non-numeric Nivel; that is caught below with code 100 and the
                ' login fails.
                oVariables.NivelAcceso = CInt(oRsPer.Fields("Nivel").Value)
            End If

            oRsPer = Nothing
            oRs = Nothing

            segLogon = True

        Catch s As SqlClient.SqlException
            nError = 101
            sError = "segLogon()" & vbNewLine & s.Message
            segLogon = False
        Catch ex As Exception
            nError = 100
            sError = "segLogon()" & vbNewLine & ex.Message
            segLogon = False
        End Try
    End Function

    ''' <summary>
    ''' Returns True only when the current operator's profile has an active ('AC') permission row
    ''' for ClaveMenu in company sEmpresaActual. segLogon and ERP_Login must have set both values
    ''' first. A plain False leaves nError at 0 and sError unchanged, so callers write the refusal
    ''' message.
    ''' </summary>
    Public Function PermisoMenu(ClaveMenu As String) As Boolean
        Dim oRs As ADODB.Recordset

        nError = 0

        Try

            SQL = ""
            SQL = SQL & "SELECT Menu "
            SQL = SQL & "FROM " & scnBaseSeguridad & "..Permisos Permisos "
            SQL = SQL & "INNER JOIN " & scnBaseSeguridad & "..Operadores Operadores ON Permisos.Perfil = Operadores.Perfil "
            SQL = SQL & "WHERE "
            SQL = SQL & "Operadores.Operador = '" & Replace(sOperadorActual, "'", "''") & "' AND "
            SQL = SQL & "Permisos.Empresa = '" & Replace(sEmpresaActual, "'", "''") & "' AND "
            SQL = SQL & "Permisos.Menu = '" & Replace(ClaveMenu, "'", "''") & "' AND Permisos.Estado = 'AC'"

            oRs = New ADODB.Recordset
            oRs = oVariables.Conexion.Execute(SQL)

            If oRs.EOF Then
                Return False
            End If

            oRs = Nothing

            Return True

        Catch s As SqlClient.SqlException
            nError = 101
            sError = "PermisoMenu() - " & s.Message
            Return False
        Catch ex As Exception
            nError = 100
            sError = "PermisoMenu() - " & ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Reserves the next sequence number for Fl_Tabla in table Folio inside an ADODB transaction
    ''' and returns it as text, or "" with nError set on failure. The first request for a table
    ''' inserts it with 1. Later requests increment and then read, so a stored 41 becomes 42 and
    ''' "42" is returned.
    ''' </summary>
    Public Function GetDBKey(ByVal Fl_Tabla As String, Optional Longitud As Integer = 10) As String

        Dim bTransaccion As Boolean

        Try
            Dim oRs As ADODB.Recordset
            Dim Fl_Folio As Double

            'El incremento y la lectura del folio van en una transaccion: otra peticion no lee el mismo valor
            oVariables.Conexion.BeginTrans()
            ' Marks that a transaction is open, so the handlers roll back only when BeginTrans
            ' itself succeeded.
            bTransaccion = True

            'Acceder al folio de la Tabla
            SQL = "SELECT Fl_Folio FROM Folio WHERE Fl_Tabla = '" & Replace(Fl_Tabla, "'", "''") & "'"
            oRs = New ADODB.Recordset
            oRs = oVariables.Conexion.Execute(SQL)


            If oRs.EOF Then

                'Como no existe, insertamos la tabla con valor 1
                SQL = "INSERT INTO Folio (Fl_Tabla, Fl_Folio) VALUES('" & Replace(UCase(Fl_Tabla), "'", "''") & "', 1)"
                ' New tables are stored upper-cased, while the lookups above and below compare
                ' Fl_Tabla as given.
                oVariables.Conexion.Execute(SQL)
                Fl_Folio = 1

            Else

                'Incrementamos el folio
                oRs = Nothing
                ' The increment happens before the read, so the value read back is the new one.
                SQL = "UPDATE Folio SET Fl_Folio = Fl_Folio + 1 WHERE Fl_Tabla = '" & Replace(Fl_Tabla, "'", "''") & "'"
                oVariables.Conexion.Execute(SQL)

                'Ahora generamos el folio
                SQL = "SELECT Fl_Folio FROM Folio WHERE Fl_Tabla = '" & Replace(Fl_Tabla, "'", "''") & "'"
                oRs = oVariables.Conexion.Execute(SQL)
                ' The field text is converted to Double. ToString on a whole Double gives no
                ' decimals, so 42 yields "42".
                Fl_Folio = oRs.Fields("Fl_Folio").Value.ToString

            End If

            oRs = Nothing
            ' Committed only after the value is read, keeping the increment and the read in one
            ' transaction.
            oVariables.Conexion.CommitTrans()

            Return Fl_Folio.ToString

        Catch s2 As SqlClient.SqlException
            If bTransaccion Then oVariables.Conexion.RollbackTrans()
            nError = 101
            sError = "GetDBKey() - " & s2.Message
            Return ""
        Catch ex2 As Exception
            If bTransaccion Then oVariables.Conexion.RollbackTrans()
            nError = 100
            sError = "GetDBKey() - " & ex2.Message
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' Maps a company description to its key from Empresas in the security database. Returns ""
    ''' both when no row matches and when the query fails; only the failure also sets nError and
    ''' sError.
    ''' </summary>
    Private Function GetIDEmpresa(sDataBase As String) As String
        Dim oRs As ADODB.Recordset
        Dim sKey As String

        Try

            SQL = "SELECT Clave FROM " & scnBaseSeguridad & "..Empresas WHERE Descripcion = '" & Replace(sDataBase, "'", "''") & "'"
            oRs = oVariables.Conexion.Execute(SQL)

            If oRs.EOF Then
                sKey = ""
            Else
                sKey = oRs.Fields("Clave").Value.ToString
            End If

            oRs = Nothing

            Return sKey

        Catch s As SqlClient.SqlException
            nError = 101
            sError = "GetIDEmpresa() - " & s.Message
            Return ""
        Catch ex As Exception
            nError = 100
            sError = "GetIDEmpresa() - " & ex.Message
            Return ""
        End Try

    End Function

#End Region

#Region "Funciones generales"

    ''' <summary>
    ''' Uses a 24-hour layout, so 3:05:09 PM gives a time part of 15:05:09. The year-first order
    ''' matches the DATEFORMAT YMD that Conexion sets.
    ''' </summary>
    Public Function FormatFH(xFecha As Date) As String
        'Esta función convierte de Fecha a formato para sql = Hora
        FormatFH = Format(xFecha, "yyyy-MM-dd HH:mm:ss")
    End Function

    ''' <summary>
    ''' Date-only counterpart of FormatFH, with the same year-month-day order.
    ''' </summary>
    Public Function FormatF(xFecha As Date) As String
        FormatF = Format(xFecha, "yyyy-MM-dd")
    End Function

    ''' <summary>
    ''' Produces the same text as FormatF, or as FormatFH when MostrarHora is True, by padding each
    ''' part separately: the year to four digits and the rest to two, so month 7 becomes "07".
    ''' </summary>
    Public Function FormatFecha(xFecha As Date, Optional MostrarHora As Boolean = False) As String
        Dim wFecha As String
        wFecha = Format(Year(xFecha), "0000") & "-" & Format(Month(xFecha), "00") & "-" & Format(Microsoft.VisualBasic.DateAndTime.Day(xFecha), "00")
        If MostrarHora = True Then wFecha = wFecha & " " & Format(Hour(xFecha), "00") & ":" & Format(Minute(xFecha), "00") & ":" & Format(Second(xFecha), "00")

        Return wFecha
    End Function

#End Region

#Region "Funciones compartidas"

    ''' <summary>
    ''' Returns field CampoRegreso from the first row of Tabla where sKey1 equals sValor1,
    ''' optionally also filtered by the raw condition sParams. Only sValor1 has its quotes doubled;
    ''' the table name, field names and sParams are inserted as given, so callers must pass valid
    ''' SQL fragments. The same "" comes back for no row, for an error and for an empty stored
    ''' value.
    ''' </summary>
    Public Function Existe_Clave(Tabla As String, sKey1 As String, sValor1 As String, CampoRegreso As String, Optional sParams As String = "") As String
        Dim oRs As ADODB.Recordset
        Dim Valor As String

        Try

            SQL = "SELECT " & CampoRegreso & " AS Nombre FROM " & Tabla & " WHERE " & sKey1 & " = '" & Replace(sValor1, "'", "''") & "' "
            ' sParams is joined with AND; for example, "Estado = 'AC'" narrows the match further.
            If sParams <> "" Then SQL = SQL & " AND " & sParams

            oRs = New ADODB.Recordset
            oRs = oVariables.Conexion.Execute(SQL)

            If oRs.EOF Then
                Valor = ""
            Else
                Valor = oRs.Fields("Nombre").Value.ToString
            End If

            oRs = Nothing

            Return Valor

        Catch s As SqlClient.SqlException
            nError = 101
            sError = "Existe_Clave() - " & s.Message
            Return ""
        Catch ex As Exception
            nError = 100
            sError = "Existe_Clave() - " & ex.Message
            Return ""
        End Try

    End Function

#End Region

End Module
