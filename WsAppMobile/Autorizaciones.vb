' Lists the documents waiting in state 'PXA' in three tables (Orden_Compra, Gasto_Registro and
' Cheque) and authorizes or cancels one of them. Both public functions pass each table through the
' same two gates, PermisoMenu and then oVariables.Get_Restriccion with the restriction "CHPXA".
' Both report their outcome through the shared nError and sError values, and on an exception they
' call Cerrar_Conexion(True). Listar_Autorizaciones builds one SELECT, or a UNION ALL of several,
' and maps the rows to Clases.Autorizacion. Autoriza issues UPDATE statements on
' oVariables.Conexion, hands expense and cheque work to late-bound components, and wraps the
' cheque authorization in a connection transaction.
Imports System.Data.SqlClient
Imports System.Web
Imports System.Math
Imports ADODB
''' <summary>
''' Holds no state of its own; it works on the shared oVariables connection, the shared SQL string,
''' sOperadorActual and the nError/sError pair.
''' </summary>
Module Autorizaciones


    ''' <summary>
    ''' sTabla picks "ORDEN_COMPRA", "GASTO_REGISTRO" or "CHEQUE"; any other value, including an
    ''' empty string, falls to Case Else, which merges every table the user may see. Returns Nothing
    ''' when a gate blocks or no query was built, and otherwise a list that may be empty.
    ''' </summary>
    Public Function Listar_Autorizaciones(ByVal sTabla As String) As List(Of Clases.Autorizacion)

        Dim MiRecordset As ADODB.Recordset
        Dim lista As New List(Of Clases.Autorizacion)
        Dim bValidacion As Boolean
        Dim sSQL As String

        Try

            sSQL = ""

            ' Each of the three named cases returns Nothing at its first failed gate. Only Case
            ' Else keeps going past failed gates.
            Select Case sTabla
                Case "ORDEN_COMPRA"
                    ' PermisoMenu may already have set an error of its own; the 3000 code and
                    ' message are written only while nError is still 0, so an earlier code is
                    ' kept.
                    If PermisoMenu("CO001") = False Then
                        If nError = 0 Then
                            nError = 3000
                            sError = "SIN ACCESO A LA TRANSACCION CO001"
                        End If
                        Return Nothing
                    End If
                    ' obtenemos restriccion
                    bValidacion = oVariables.Get_Restriccion("CO001", "CHPXA")
                    ' A second gate after menu access: the user must also hold the "CHPXA"
                    ' restriction for the same transaction, or the call fails with 105.
                    If bValidacion = False Then
                        nError = 105
                        sError = "No tiene asignado el permiso para Autorizaciones de ordenes de compra"
                        Return Nothing
                    End If

                    ' pasó las validaciones continuamos con la busqueda de informacion

                    sSQL = ""
                    ' PRIMER SELECT: ORDEN DE COMPRA
                    sSQL &= "SELECT DISTINCT "
                    ' The literal table name is returned as a column so the caller can tell which
                    ' source each row came from. It is also the sTabla value that Autoriza
                    ' expects.
                    sSQL &= "   'ORDEN_COMPRA' AS TABLA, "
                    sSQL &= "   Oc_Folio as FOLIO, "
                    sSQL &= "   Oc_Comentario AS COMENTARIO, "
                    sSQL &= "   Oper_Alta AS SOLICITA, "
                    sSQL &= "   Es_Cve_Estado AS ESTADO "
                    sSQL &= "FROM Orden_Compra "
                    sSQL &= "WHERE "
                    ' Only rows in state 'PXA' are listed; Autoriza moves them to 'AC' or 'CA',
                    ' which takes them out of this list.
                    sSQL &= "   Es_Cve_Estado = 'PXA' "

                Case "GASTO_REGISTRO"
                    If PermisoMenu("AG008") = False Then
                        If nError = 0 Then
                            nError = 3000
                            sError = "SIN ACCESO A LA TRANSACCION AG008"
                        End If
                        Return Nothing
                    End If
                    ' obtenemos restriccion
                    bValidacion = oVariables.Get_Restriccion("AG008", "CHPXA")
                    If bValidacion = False Then
                        nError = 105
                        sError = "No tiene asignado el permiso para Autorizaciones de registro de gastos"
                        Return Nothing
                    End If

                    ' pasó las validaciones continuamos con la busqueda de informacion
                    sSQL = ""
                    ' PRIMER SELECT: GASTO DE REGISTRO
                    sSQL &= "SELECT DISTINCT "
                    sSQL &= "   'GASTO_REGISTRO' AS TABLA, "
                    sSQL &= "   Gr_Folio AS FOLIO, "
                    sSQL &= "   Gr_Comentario AS COMENTARIO, "
                    sSQL &= "   Oper_Alta AS SOLICITA, "
                    sSQL &= "   Es_Cve_Estado AS ESTADO "
                    sSQL &= "FROM Gasto_Registro "
                    sSQL &= "WHERE "
                    sSQL &= "   Es_Cve_Estado = 'PXA' "

                Case "CHEQUE"
                    If PermisoMenu("TS018") = False Then
                        If nError = 0 Then
                            nError = 3000
                            sError = "SIN ACCESO A LA TRANSACCION TS018"
                        End If
                        Return Nothing
                    End If
                    ' obtenemos restriccion
                    bValidacion = oVariables.Get_Restriccion("TS018", "CHPXA")
                    If bValidacion = False Then
                        nError = 105
                        sError = "No tiene asignado el permiso para Autorizaciones de cheques"
                        Return Nothing
                    End If

                    ' pasó las validaciones continuamos con la busqueda de informacion
                    sSQL = ""
                    ' PRIMER SELECT: CHEQUE
                    sSQL &= "SELECT DISTINCT "
                    sSQL &= "   'CHEQUE' AS TABLA, "
                    sSQL &= "   Ch_Folio AS FOLIO, "
                    sSQL &= "   Ch_Concepto AS COMENTARIO, "
                    sSQL &= "   Oper_Alta AS SOLICITA, "
                    sSQL &= "   Es_Cve_Estado AS ESTADO "
                    sSQL &= "FROM Cheque "
                    sSQL &= "WHERE "
                    sSQL &= "   Es_Cve_Estado = 'PXA' "

                ' Failures on Orden_Compra and Gasto_Registro are recorded but do not stop the
                ' loop; only the cheque gates return Nothing. Example: CO001 passes but the
                ' restriction fails (nError 105), AG008 menu access is denied (nError is no longer
                ' 0, so it is left unchanged), and TS018 passes. The query then lists cheques
                ' only, and the 105 is later overwritten by 3001 or 3002.
                Case Else
                    ' no es una tabla especifica di todas?
                    ' VALIDACION: ORDEN_COMPRA
                    If PermisoMenu("CO001") = False Then
                        ' Within Case Else the 3000 messages are appended after a vbCrLf only when
                        ' nError was still 0, so a second denial adds nothing once a code is set.
                        If nError = 0 Then
                            nError = 3000
                            sError = "SIN ACCESO A LA TRANSACCION CO001"
                        End If
                    Else
                        ' obtenemos restriccion
                        bValidacion = oVariables.Get_Restriccion("CO001", "CHPXA")
                        If bValidacion = False Then
                            nError = 105
                            sError = "No tiene asignado el permiso para Autorizaciones de ordenes de compra"
                        Else
                            ' pasó las validaciones continuamos con la busqueda de informacion
                            sSQL = ""
                            ' PRIMER SELECT: ORDEN DE COMPRA
                            sSQL &= "SELECT DISTINCT "
                            sSQL &= "   'ORDEN_COMPRA' AS TABLA, "
                            sSQL &= "   Oc_Folio AS FOLIO, "
                            sSQL &= "   Oc_Comentario AS COMENTARIO, "
                            sSQL &= "   Oper_Alta AS SOLICITA, "
                            sSQL &= "   Es_Cve_Estado AS ESTADO "
                            sSQL &= "FROM Orden_Compra "
                            sSQL &= "WHERE "
                            ' This SELECT starts sSQL afresh. Later tables add to it only after a
                            ' UNION ALL, so the order of the three blocks decides the order of the
                            ' parts.
                            sSQL &= "   Es_Cve_Estado = 'PXA' "
                        End If
                    End If

                    ' VALIDACION: GASTO_REGISTRO
                    If PermisoMenu("AG008") = False Then
                        If nError = 0 Then
                            nError = 3000
                            If sError = "" Then
                                sError = "SIN ACCESO A LA TRANSACCION AG008"
                            Else
                                sError &= vbCrLf & "SIN ACCESO A LA TRANSACCION AG008"
                            End If
                        End If
                    Else
                        ' obtenemos restriccion
                        bValidacion = oVariables.Get_Restriccion("AG008", "CHPXA")
                        ' A failed restriction always sets 105 and appends its message, even when
                        ' an earlier failure already set a code.
                        If bValidacion = False Then
                            nError = 105
                            If sError = "" Then
                                sError = "No tiene asignado el permiso para Autorizaciones de registro de gastos"
                            Else
                                sError &= vbCrLf & "No tiene asignado el permiso para Autorizaciones de registro de gastos"
                            End If
                        Else
                            ' pasó las validaciones continuamos con la busqueda de informacion
                            If sSQL <> "" Then sSQL &= " UNION ALL "
                            ' SEGUNDO SELECT: GASTO DE REGISTRO
                            sSQL &= "SELECT DISTINCT "
                            sSQL &= "   'GASTO_REGISTRO' AS TABLA, "
                            sSQL &= "   Gr_Folio AS FOLIO, "
                            sSQL &= "   Gr_Comentario AS COMENTARIO, "
                            sSQL &= "   Oper_Alta AS SOLICITA, "
                            sSQL &= "   Es_Cve_Estado AS ESTADO "
                            sSQL &= "FROM Gasto_Registro "
                            sSQL &= "WHERE "
                            sSQL &= "   Es_Cve_Estado = 'PXA' "
                        End If
                    End If

                    ' VALIDACION: CHEQUE
                    If PermisoMenu("TS018") = False Then
                        If nError = 0 Then
                            nError = 3000
                            If sError = "" Then
                                sError = "SIN ACCESO A LA TRANSACCION TS018"
                            Else
                                sError &= vbCrLf & "SIN ACCESO A LA TRANSACCION TS018"
                            End If
                        End If
                        ' A missing TS018 menu access returns Nothing even when the first two
                        ' SELECTs were built, so no rows come back at all.
                        Return Nothing
                    End If
                    ' obtenemos restriccion
                    bValidacion = oVariables.Get_Restriccion("TS018", "CHPXA")
                    If bValidacion = False Then
                        nError = 105
                        If sError = "" Then
                            sError = "No tiene asignado el permiso para Autorizaciones de cheques"
                        Else
                            sError &= vbCrLf & "No tiene asignado el permiso para Autorizaciones de cheques"
                        End If
                        ' The same holds for a missing cheque restriction: the SQL already built
                        ' is dropped.
                        Return Nothing
                    Else
                        ' pasó las validaciones continuamos con la busqueda de informacion
                        If sSQL <> "" Then sSQL &= " UNION ALL "
                        ' TERCER SELECT: CHEQUE
                        sSQL &= "SELECT DISTINCT "
                        sSQL &= "   'CHEQUE' AS TABLA, "
                        sSQL &= "   Ch_Folio AS FOLIO, "
                        sSQL &= "   Ch_Concepto AS COMENTARIO, "
                        sSQL &= "   Oper_Alta AS SOLICITA, "
                        sSQL &= "   Es_Cve_Estado AS ESTADO "
                        sSQL &= "FROM Cheque "
                        sSQL &= "WHERE "
                        sSQL &= "   Es_Cve_Estado = 'PXA' "
                    End If

            End Select

            ' ORDER BY is appended once, after the last SELECT, so it sorts the whole union by
            ' table name and then by folio. FOLIO is compared as whatever type the columns yield.
            If sSQL <> "" Then
                sSQL &= " ORDER BY TABLA ASC, FOLIO ASC "
            Else
                ' No query was built, so the function returns Nothing and leaves nError/sError as
                ' the gates set them.
                Return Nothing
            End If

            MiRecordset = New Recordset
            ' Execute returns its own recordset, which replaces the one created on the line above.
            MiRecordset = oVariables.Conexion.Execute(sSQL)


            While MiRecordset.EOF = False

                ' Every column is read through Value.ToString. A DBNull becomes an empty string,
                ' so a null comment or requester does not throw.
                lista.Add(New Clases.Autorizacion With {
                    .Tabla = MiRecordset.Fields("TABLA").Value.ToString,
                    .Documento = MiRecordset.Fields("FOLIO").Value.ToString,
                    .Descripcion = MiRecordset.Fields("COMENTARIO").Value.ToString,
                    .Solicitante = MiRecordset.Fields("SOLICITA").Value.ToString,
                    .Estado = MiRecordset.Fields("ESTADO").Value.ToString
                    })

                MiRecordset.MoveNext()

            End While

            MiRecordset = Nothing

            ' An empty result still returns the empty list, with 3002 and "EOF". Otherwise the
            ' count goes into the message; for example, 4 rows give 3001 and "(4) REGISTROS
            ' ENCONTRADOS".
            If lista.Count = 0 Then
                nError = 3002
                sError = "EOF"
            Else
                nError = 3001
                sError = "(" & lista.Count.ToString & ") REGISTROS ENCONTRADOS"
            End If

            Return lista

        Catch ex As SqlException
            ' Both handlers close the connection with Cerrar_Conexion(True), put the exception
            ' text into sError and return Nothing: 101 for SqlException, 100 for anything else.
            Cerrar_Conexion(True)
            nError = 101
            sError = "Listar_Autorizaciones(); " & ex.Message & "ERROR INTERNO DEL SISTEMA."
            Return Nothing
        Catch ex As Exception
            Cerrar_Conexion(True)
            nError = 100
            sError = "Listar_Autorizaciones();" & ex.Message
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Doubles every single quote so a value can sit inside a '...' SQL literal; for example, AB'12
    ''' becomes AB''12. Every folio in Autoriza goes through it.
    ''' </summary>
    Private Function Sql_Texto(ByVal sValor As String) As String
        Return Replace(sValor, "'", "''")
    End Function

    ''' <summary>
    ''' bAutorizado True moves the document to 'AC', and False cancels it to 'CA' with the
    ''' Oper_Baja/Fecha_Baja stamp. Returns True on success and False with nError/sError set on any
    ''' failure.
    ''' </summary>
    Public Function Autoriza(ByVal sTabla As String, ByVal sDocumento As String, ByVal bAutorizado As Boolean) As Boolean

        Dim MiRecordset As ADODB.Recordset
        Dim MiRecordsetAux As ADODB.Recordset
        Dim bValidacion As Boolean
        Dim bGenera_Cxp As Boolean
        Dim bTransferencia As Boolean
        Dim dFecha_Cheque As Date
        Dim bFirme As Boolean
        ' Tracks whether BeginTrans is open, so that the catch handlers roll back only a
        ' transaction that exists.
        Dim lbTransaccion As Boolean = False
        Dim sCxp_Folio As String
        Dim sCve_Gasto As String
        Dim dFecha_Ini As Date
        Dim oGasto As Object
        Dim oProceso As Object

        Try

            ' One timestamp is taken up front and used for every date column written below, so the
            ' authorization, modification and cancellation dates of one call all match.
            dFecha_Ini = Now

            Select Case sTabla
                Case "ORDEN_COMPRA"
                    If PermisoMenu("CO001") = False Then
                        If nError = 0 Then
                            nError = 3000
                            sError = "SIN ACCESO A LA TRANSACCION CO001"
                        End If
                        Return False
                    End If
                    ' obtenemos restriccion
                    bValidacion = oVariables.Get_Restriccion("CO001", "CHPXA")
                    If bValidacion = False Then
                        nError = 105
                        sError = "No tiene asignado el permiso para Autorizaciones de ordenes de compra"
                        Return False
                    End If
                    ' pasó las validaciones continuamos con la operación
                    If bAutorizado Then
                        SQL = ""
                        SQL &= "UPDATE Orden_Compra SET "
                        SQL &= "   Oc_Fecha_Autorizacion = '" & FormatFecha(dFecha_Ini, True) & "',"
                        SQL &= "   Oc_Autorizo = '" & sOperadorActual & "',"
                        SQL &= "   Es_Cve_Estado = 'AC',"
                        SQL &= "   Oper_Ult_Modif = '" & sOperadorActual & "', "
                        SQL &= "   Fecha_Ult_Modif = '" & FormatFecha(dFecha_Ini, True) & "' "
                        SQL &= "WHERE Oc_Folio = '" & Sql_Texto(sDocumento) & "' "

                        oVariables.Conexion.Execute(SQL)

                    Else
                        ' Cancelling sets 'CA' and fills both the last-modified and the baja audit
                        ' columns with the same operator and timestamp.
                        SQL = ""
                        SQL &= "UPDATE Orden_Compra SET "
                        SQL &= "   Es_Cve_Estado = 'CA', "
                        SQL &= "   Oper_Ult_Modif = '" & sOperadorActual & "', "
                        SQL &= "   Fecha_Ult_Modif = '" & FormatFecha(dFecha_Ini, True) & "', "
                        SQL &= "   Oper_Baja = '" & sOperadorActual & "', "
                        SQL &= "   Fecha_Baja = '" & FormatFecha(dFecha_Ini, True) & "' "
                        SQL &= "WHERE Oc_Folio = '" & Sql_Texto(sDocumento) & "' "

                        oVariables.Conexion.Execute(SQL)
                    End If

                Case "GASTO_REGISTRO"
                    If PermisoMenu("AG008") = False Then
                        If nError = 0 Then
                            nError = 3000
                            sError = "SIN ACCESO A LA TRANSACCION AG008"
                        End If
                        Return False
                    End If
                    ' obtenemos restriccion
                    bValidacion = oVariables.Get_Restriccion("AG008", "CHPXA")
                    If bValidacion = False Then
                        nError = 105
                        sError = "No tiene asignado el permiso para Autorizaciones de registro de gastos"
                        Return False
                    End If
                    ' pasó las validaciones continuamos con la operación
                    oGasto = CreateObject("gastoregistroPRO.GastoRegistro")

                    ' An empty document skips all database work, and the function still returns
                    ' True.
                    If sDocumento <> "" Then
                        If bAutorizado Then
                            SQL = ""
                            ' Gr_Genera_Cxp is read before the update. Only the text "SI" counts
                            ' as true, and a missing row leaves bGenera_Cxp False.
                            SQL &= "SELECT Gr_Genera_Cxp "
                            SQL &= "FROM Gasto_Registro "
                            SQL &= "WHERE Gr_Folio = '" & Sql_Texto(sDocumento) & "'"
                            MiRecordsetAux = New Recordset
                            MiRecordsetAux = oVariables.Conexion.Execute(SQL)
                            bGenera_Cxp = False
                            If MiRecordsetAux.EOF = False Then
                                bGenera_Cxp = (MiRecordsetAux.Fields("Gr_Genera_Cxp").Value.ToString = "SI")
                            End If
                            MiRecordsetAux = Nothing

                            ' The state change runs before the component call and outside any
                            ' transaction. If Aplicar_Factura_Gasto then fails, the row stays 'AC'
                            ' and the function returns False with 2300.
                            SQL = ""
                            SQL &= "UPDATE Gasto_Registro SET "
                            SQL &= "  Es_Cve_Estado = 'AC', "
                            SQL &= "  Oper_Ult_Modif = '" & sOperadorActual & "', "
                            SQL &= "  Fecha_Ult_Modif = '" & FormatFecha(dFecha_Ini, True) & "' "
                            SQL &= "WHERE Gr_Folio = '" & Sql_Texto(sDocumento) & "'"

                            oVariables.Conexion.Execute(SQL)
                            ' Ejecucion en componente
                            If Not oGasto.Aplicar_Factura_Gasto(sDocumento, bGenera_Cxp) Then
                                nError = 2300
                                sError = "Autorizaciones.Autoriza() - " & oGasto.Error
                                oGasto = Nothing
                                Return False
                            End If
                        Else
                            SQL = ""
                            SQL &= "UPDATE Gasto_Registro SET "
                            SQL &= "  Es_Cve_Estado = 'CA', "
                            SQL &= "  Oper_Ult_Modif = '" & sOperadorActual & "', "
                            SQL &= "  Fecha_Ult_Modif = '" & FormatFecha(dFecha_Ini, True) & "', "
                            SQL &= "  Oper_Baja = '" & sOperadorActual & "', "
                            SQL &= "  Fecha_Baja = '" & FormatFecha(dFecha_Ini, True) & "' "
                            SQL &= "WHERE Gr_Folio = '" & Sql_Texto(sDocumento) & "'"

                            oVariables.Conexion.Execute(SQL)
                        End If
                    End If
                    oGasto = Nothing

                Case "CHEQUE"
                    If PermisoMenu("TS018") = False Then
                        If nError = 0 Then
                            nError = 3000
                            sError = "SIN ACCESO A LA TRANSACCION TS018"
                        End If
                        Return False
                    End If
                    ' obtenemos restriccion
                    bValidacion = oVariables.Get_Restriccion("TS018", "CHPXA")
                    If bValidacion = False Then
                        nError = 105
                        sError = "No tiene asignado el permiso para Autorizaciones de cheques"
                        Return False
                    End If
                    ' pasó las validaciones continuamos con la operación
                    oProceso = CreateObject("tesoreriaPRO.Tesoreria")

                    If sDocumento <> "" Then
                        If bAutorizado Then
                            SQL = ""
                            ' The join with Tipo_Cheque brings in Tc_Solicitar, which chooses the
                            ' branch below. A cheque whose type has no Tipo_Cheque row is not
                            ' returned and is reported as not found.
                            SQL &= "SELECT "
                            SQL &= "   Cheque.Ch_Transferencia, "
                            SQL &= "   Cheque.Ch_Aplicar, "
                            SQL &= "   Cheque.Ch_Firme, "
                            SQL &= "   Cheque.Ch_Fecha, "
                            SQL &= "   Tipo_Cheque.Tc_Solicitar, Cheque.Es_Cve_Estado "
                            SQL &= "FROM Cheque "
                            SQL &= "   INNER JOIN Tipo_Cheque ON Cheque.Tc_Cve_Tipo_Cheque = Tipo_Cheque.Tc_Cve_Tipo_Cheque "
                            SQL &= "WHERE Ch_Folio = '" & Sql_Texto(sDocumento) & "' "
                            MiRecordset = New Recordset
                            MiRecordset = oVariables.Conexion.Execute(SQL)
                            bGenera_Cxp = False
                            sCve_Gasto = ""
                            bTransferencia = False
                            bFirme = False

                            ' A folio with no row stops the call with 2300 before any transaction
                            ' is opened.
                            If MiRecordset.EOF Then
                                nError = 2300
                                sError = "Autorizaciones.Autoriza() - " & vbCrLf & "NO SE ENCONTRO EL DOCUMENTO " & sDocumento & " "
                                Return False
                            Else
                                ' Only a 'PXA' cheque may be authorized. For example, one already
                                ' in 'AC' fails with 2300, and the message names its current
                                ' state.
                                If MiRecordset.Fields("Es_Cve_Estado").Value.ToString <> "PXA" Then
                                    nError = 2300
                                    sError = "Autorizaciones.Autoriza() - " & vbCrLf & "NO ES POSIBLE AUTORIZAR EL DOCUMENTO: " & sDocumento & ", CON ESTADO " & MiRecordset.Fields("Es_Cve_Estado").Value.ToString
                                    MiRecordset = Nothing
                                    Return False
                                End If

                                ' The flags count as true only for the text "SI". dFecha_Cheque
                                ' and bFirme are later passed to Aplicar_Cheque.
                                bGenera_Cxp = (MiRecordset.Fields("Ch_Aplicar").Value.ToString = "SI")
                                sCve_Gasto = MiRecordset.Fields("Tc_Solicitar").Value.ToString
                                bTransferencia = (MiRecordset.Fields("Ch_Transferencia").Value.ToString = "SI")
                                bFirme = (MiRecordset.Fields("Ch_Firme").Value.ToString = "SI")
                                ' CDate on a null Ch_Fecha would throw; the catch then runs while
                                ' lbTransaccion is still False.
                                dFecha_Cheque = CDate(MiRecordset.Fields("Ch_Fecha").Value)
                            End If

                            MiRecordset = Nothing

                            ' The transaction opens only after the reads, so the bank movement,
                            ' the state updates and both component calls either commit together or
                            ' are rolled back.
                            oVariables.Conexion.BeginTrans()
                            lbTransaccion = True
                            ' Se tiene que aplicar el cheque en el modulo correspondiente :(, este paso es necesario para mandarle el id del movimiento bancario
                            Select Case sCve_Gasto
                                Case "02" ' Cheque
                                    ' The bank movement is registered first, which the comment
                                    ' above says is needed to pass on the bank movement id. On
                                    ' failure, the rollback and the component's Error text are
                                    ' returned.
                                    If Not oProceso.Registra_Movimiento_Bancario_Cheque(sDocumento) Then
                                        oVariables.Conexion.RollbackTrans()
                                        lbTransaccion = False
                                        nError = 2300
                                        sError = "Autorizaciones.Autoriza() - " & vbCrLf & oProceso.Error
                                        oProceso = Nothing
                                        Return False
                                    End If
                                    ' Obteniendo los datos del Cheque_x_aplicar
                                    sCxp_Folio = Existe_Clave("Cheque_x_Aplicar", "Ch_Folio", sDocumento, "Cxp_Folio", "")
                                    ' Actualizando el gasto por comprobar
                                    SQL = "UPDATE Gasto_x_Comprobar " & _
                                        "SET Es_Cve_Estado = 'PA' " & _
                                        "WHERE Gc_Folio = '" & Sql_Texto(sCxp_Folio) & "'"
                                    oVariables.Conexion.Execute(SQL)
                                    SQL = "UPDATE Cheque SET Es_Cve_Estado = '" & "AC" & "' " & _
                                        "WHERE Ch_Folio = '" & Sql_Texto(sDocumento) & "'"
                                    oVariables.Conexion.Execute(SQL)
                                ' A transfer registers the bank movement in the same way but does
                                ' not touch Gasto_x_Comprobar.
                                Case "05" ' transferencia
                                    If Not oProceso.Registra_Movimiento_Bancario_Cheque(sDocumento) Then
                                        oVariables.Conexion.RollbackTrans()
                                        lbTransaccion = False
                                        nError = 2300
                                        sError = "Autorizaciones.Autoriza() - " & vbCrLf & oProceso.Error
                                        oProceso = Nothing
                                        Return False
                                    End If
                                    ' Actualizando el cheque
                                    SQL = "UPDATE Cheque SET Es_Cve_Estado = '" & "AC" & "' " & _
                                        "WHERE Ch_Folio = '" & Sql_Texto(sDocumento) & "' "
                                    oVariables.Conexion.Execute(SQL)
                                Case Else
                                    oVariables.Conexion.RollbackTrans()
                                    lbTransaccion = False
                                    nError = 2300
                                    sError = "Autorizaciones.Autoriza() - " & vbCrLf & "EL TIPO DE CHEQUE/TRANSFERENCIA NO REQUIERE AUTORIZACION!"
                                    Return False
                            End Select

                            ' Both branches already set 'AC'; this shared update sets it again and
                            ' adds the last-modified operator and timestamp.
                            SQL = ""
                            SQL &= "UPDATE Cheque SET "
                            SQL &= "  Es_Cve_Estado = 'AC', "
                            SQL &= "  Oper_Ult_Modif = '" & sOperadorActual & "', "
                            SQL &= "  Fecha_Ult_Modif = '" & FormatFecha(dFecha_Ini, True) & "' "
                            SQL &= "WHERE Ch_Folio = '" & Sql_Texto(sDocumento) & "'"

                            oVariables.Conexion.Execute(SQL)

                            ' Ejecucion en componente
                            If Not oProceso.Aplicar_Cheque(sDocumento, dFecha_Cheque, bFirme) Then
                                oVariables.Conexion.RollbackTrans()
                                nError = 2300
                                sError = "Autorizaciones.Autoriza() - " & oProceso.Error
                                oProceso = Nothing
                                Return False
                            End If

                            ' actualizando el archivo de solicitud generado por la transferencia
                            If Not oProceso.Finalizar_Cheque(sDocumento) Then
                                oVariables.Conexion.RollbackTrans()
                                lbTransaccion = False
                                nError = 2300
                                sError = "Autorizaciones.Autoriza() - " & oProceso.Error
                                oProceso = Nothing
                                Return False
                            End If

                            ' The commit happens only after both component calls succeed, and then
                            ' the flag is cleared so the handlers do not roll back a closed
                            ' transaction.
                            oVariables.Conexion.CommitTrans()
                            lbTransaccion = False
                        Else
                            ' Cancelling a cheque checks neither its current state nor its type,
                            ' and runs outside a transaction.
                            SQL = ""
                            SQL &= "UPDATE Cheque SET "
                            SQL &= "  Es_Cve_Estado = 'CA', "
                            SQL &= "  Oper_Ult_Modif = '" & sOperadorActual & "', "
                            SQL &= "  Fecha_Ult_Modif = '" & FormatFecha(dFecha_Ini, True) & "', "
                            SQL &= "  Oper_Baja = '" & sOperadorActual & "', "
                            SQL &= "  Fecha_Baja = '" & FormatFecha(dFecha_Ini, True) & "' "
                            SQL &= "WHERE Ch_Folio = '" & Sql_Texto(sDocumento) & "'"
                            oVariables.Conexion.Execute(SQL)

                        End If

                    End If
                    oProceso = Nothing

                ' A table name other than the three known ones fails with 2300 before any database
                ' work.
                Case Else
                    nError = 2300
                    sError = "Autorizaciones.Autoriza() - DEBE ENVIAR UNA TABLA"
                    Return False


            End Select

            ' True is reached after the selected branch finishes, including the gasto and cheque
            ' cases with an empty document.
            Return True

        Catch ex As SqlException
            ' The open transaction is rolled back before Cerrar_Conexion(True). The codes match
            ' the listing: 101 for SqlException and 100 otherwise.
            If lbTransaccion Then oVariables.Conexion.RollbackTrans()
            Cerrar_Conexion(True)
            nError = 101
            sError = "Autoriza(); " & ex.Message & " ERROR INTERNO DEL SISTEMA RELACIONADO A SQL."
            Return False
        Catch ex As Exception
            If lbTransaccion Then oVariables.Conexion.RollbackTrans()
            Cerrar_Conexion(True)
            nError = 100
            sError = "Autoriza();" & ex.Message & " ERROR INTERNO DEL SISTEMA."
            Return False
        End Try

    End Function


End Module
