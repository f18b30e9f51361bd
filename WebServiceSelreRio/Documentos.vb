'MANEJADORES DE LOS DOCUMENTOS QUE RECIBE RecibeDocumento: CADA UNO LEE SU <Encabezado> Y LAS LINEAS DE SU <Detalle>
'Y ENTREGA EL TRABAJO AL COMPONENTE DEL ERP DENTRO DE UNA TRANSACCION DE oVariables.Conexion
Partial Public Class Documento

    ''' <summary>
    ''' Registers an invoice from the XML document. It reads the series and client from Encabezado,
    ''' takes the next folio of that series, and adds one detail row per Detalle child. It then
    ''' advances the series counter and requests the digital stamp before committing. It returns
    ''' False with a "Facturar();" prefixed message on any failure. On success it returns True and
    ''' leaves a success message in sError. That message says whether the invoice was stamped.
    ''' </summary>
    Private Function Facturar(ByVal oDocumento As XmlNode) As Boolean

        Dim oEncabezado As XmlNode
        Dim oFactura As ventasPRO.Factura
        Dim sSerie As String
        Dim sFolio As String
        Dim nFolio As Long

        ' sError and bFirmado are class fields shared with the other handlers, so they are reset
        ' here. Otherwise a previous call's message or stamp flag would leak into this result.
        sError = ""
        bFirmado = False
        Try
            ' Every exit path after this point either rolls back or commits, so each early Return
            ' inside the Try block is paired with a RollbackTrans.
            oVariables.Conexion.BeginTrans()
            oEncabezado = oDocumento.SelectSingleNode("Encabezado")
            ' If the Serie element is missing, Item returns Nothing and InnerText throws. The
            ' Catch block then rolls back and reports the exception message.
            sSerie = oEncabezado.Item("Serie").InnerText

            'EL FOLIO DE LA FACTURA SALE DE SU SERIE
            nFolio = GetFolioFactura(sSerie)
            ' A negative folio signals failure. GetFolioFactura is expected to have left its
            ' reason in sError, which is why it is prefixed here rather than overwritten.
            If nFolio < 0 Then
                oVariables.Conexion.RollbackTrans()
                sError = "Facturar();" & sError
                Return False
            End If
            ' The folio text passed to the ERP combines the numeric folio with the series. The
            ' numeric nFolio is kept separately for UpdateSerie.
            sFolio = SetSerie(CStr(nFolio), sSerie)

            oFactura = New ventasPRO.Factura
            ' The invoice date is the current date formatted by oFunciones, not a date from the
            ' XML.
            If Not oFactura.Agregar_Encabezado(sFolio, sSerie, oEncabezado.Item("Cliente").InnerText, oFunciones.FormatFH(oFunciones.GetDate)) Then
                oVariables.Conexion.RollbackTrans()
                sError = "Facturar();" & oFactura.Error
                Return False
            End If

            ' Each child node of Detalle is read as one invoice line. An empty Detalle adds no
            ' lines and still reaches UpdateSerie and the commit.
            For Each oLinea As XmlNode In oDocumento.SelectSingleNode("Detalle").ChildNodes
                ' CDbl throws on non-numeric Cantidad or Precio text. That case lands in the Catch
                ' block and rolls back every line already added in this transaction.
                If Not oFactura.Agregar_Detalle(sFolio, oLinea.Item("Producto").InnerText, CDbl(oLinea.Item("Cantidad").InnerText), CDbl(oLinea.Item("Precio").InnerText)) Then
                    oVariables.Conexion.RollbackTrans()
                    sError = "Facturar();" & oFactura.Error
                    Return False
                End If
            Next

            ' The series counter is advanced only after the header and all lines were accepted. No
            ' message is set here, so sError keeps whatever UpdateSerie left in it.
            If Not UpdateSerie(nFolio, sSerie) Then
                oVariables.Conexion.RollbackTrans()
                Return False
            End If

            'FIRMA DIGITAL DEL COMPROBANTE
            sComprobante = oFactura.Timbrar(sFolio)
            ' An empty comprobante means stamping did not succeed. This does not abort the
            ' transaction: the invoice is still committed and the method still returns True.
            bFirmado = (sComprobante <> "")

            ' Commit happens after Timbrar, so the stamp request runs while the invoice rows are
            ' still inside the open transaction.
            oVariables.Conexion.CommitTrans()
        Catch ex As System.Exception
            oVariables.Conexion.RollbackTrans()
            sError = "Facturar();" & ex.Message
            Return False
        End Try

        ' Both branches overwrite sError with a success text. The unsigned branch appends
        ' oFactura.Error so the caller can see why stamping failed.
        If bFirmado Then
            sError = "SE REGISTRO LA FACTURA: " & sFolio
        Else
            sError = "SE REGISTRO LA FACTURA: " & sFolio & ", SIN FIRMAR: " & oFactura.Error
        End If
        Return True

    End Function

    ''' <summary>
    ''' Registers a purchase order. The folio comes from the ORDEN_COMPRA key, Proveedor and
    ''' Comentario come from Encabezado, and each Detalle line carries Producto, Cantidad and Costo.
    ''' </summary>
    Private Function OrdenCompra(ByVal oDocumento As XmlNode) As Boolean

        Dim oEncabezado As XmlNode
        Dim oOrden As comprasPRO.OrdenCompra
        Dim sFolio As String

        sError = ""
        Try
            oVariables.Conexion.BeginTrans()
            oEncabezado = oDocumento.SelectSingleNode("Encabezado")
            ' The folio is a database key for ORDEN_COMPRA converted to text and reused for the
            ' header and every detail row.
            sFolio = oFunciones.GetDBKey("", "ORDEN_COMPRA").ToString

            oOrden = New comprasPRO.OrdenCompra
            ' Comentario must be present as an element even if empty. A missing element makes
            ' InnerText throw and the whole order roll back.
            If Not oOrden.Agregar_Encabezado(sFolio, oEncabezado.Item("Proveedor").InnerText, oEncabezado.Item("Comentario").InnerText, oFunciones.FormatFH(oFunciones.GetDate)) Then
                oVariables.Conexion.RollbackTrans()
                sError = "OrdenCompra();" & oOrden.Error
                Return False
            End If

            For Each oLinea As XmlNode In oDocumento.SelectSingleNode("Detalle").ChildNodes
                ' Purchase lines read Costo where sales documents read Precio.
                If Not oOrden.Agregar_Detalle(sFolio, oLinea.Item("Producto").InnerText, CDbl(oLinea.Item("Cantidad").InnerText), CDbl(oLinea.Item("Costo").InnerText)) Then
                    oVariables.Conexion.RollbackTrans()
                    sError = "OrdenCompra();" & oOrden.Error
                    Return False
                End If
            Next

            oVariables.Conexion.CommitTrans()
        Catch ex As System.Exception
            oVariables.Conexion.RollbackTrans()
            sError = "OrdenCompra();" & ex.Message
            Return False
        End Try

        ' On success sError carries the confirmation text, so callers read sError for both
        ' outcomes.
        sError = "SE REGISTRO LA ORDEN DE COMPRA: " & sFolio
        Return True

    End Function

    ''' <summary>
    ''' Registers a customer order under a new PEDIDO key. It stores IdServicio and the sender's
    ''' Folio alongside the client, so FacturarPedido can later find this order by that pair.
    ''' </summary>
    Private Function Pedido(ByVal oDocumento As XmlNode) As Boolean

        Dim oEncabezado As XmlNode
        Dim oPedido As pedidosPRO.Pedido
        Dim sFolio As String

        sError = ""
        Try
            oVariables.Conexion.BeginTrans()
            oEncabezado = oDocumento.SelectSingleNode("Encabezado")
            sFolio = oFunciones.GetDBKey("", "PEDIDO").ToString

            oPedido = New pedidosPRO.Pedido
            ' IdServicio and Folio are the values FacturarPedido later matches against Pd_Tabla
            ' and Pd_Documento.
            If Not oPedido.Agregar_Encabezado(sFolio, oEncabezado.Item("IdServicio").InnerText, oEncabezado.Item("Folio").InnerText, oEncabezado.Item("Cliente").InnerText, oFunciones.FormatFH(oFunciones.GetDate)) Then
                oVariables.Conexion.RollbackTrans()
                sError = "Pedido();" & oPedido.Error
                Return False
            End If

            For Each oLinea As XmlNode In oDocumento.SelectSingleNode("Detalle").ChildNodes
                If Not oPedido.Agregar_Detalle(sFolio, oLinea.Item("Producto").InnerText, CDbl(oLinea.Item("Cantidad").InnerText), CDbl(oLinea.Item("Precio").InnerText)) Then
                    oVariables.Conexion.RollbackTrans()
                    sError = "Pedido();" & oPedido.Error
                    Return False
                End If
            Next

            oVariables.Conexion.CommitTrans()
        Catch ex As System.Exception
            oVariables.Conexion.RollbackTrans()
            sError = "Pedido();" & ex.Message
            Return False
        End Try

        sError = "SE REGISTRO EL PEDIDO: " & sFolio
        Return True

    End Function

    ''' <summary>
    ''' Invoices an existing active order. The order is located by IdServicio and Folio, and its
    ''' client and lines are copied from the database rather than from the XML. The series folio is
    ''' then advanced, the order is optionally closed, and the invoice is stamped, all before one
    ''' commit.
    ''' </summary>
    Private Function FacturarPedido(ByVal oDocumento As XmlNode) As Boolean

        Dim oEncabezado As XmlNode
        Dim oFactura As ventasPRO.Factura
        Dim oPedido As pedidosPRO.Pedido
        Dim oComando As New ADODB.Command
        Dim rR As ADODB.Recordset
        Dim sPedido As String
        Dim sCliente As String
        Dim sSerie As String
        Dim sFolio As String
        Dim nFolio As Long

        sError = ""
        bFirmado = False
        Try
            oVariables.Conexion.BeginTrans()
            oEncabezado = oDocumento.SelectSingleNode("Encabezado")
            sSerie = oEncabezado.Item("Serie").InnerText
            ' Only the text SI in any letter case closes the order. Any other value, such as NO or
            ' "SI " with a trailing space, leaves it open.
            CerrarPedido = (oEncabezado.Item("CerrarPedido").InnerText.ToUpper = "SI")

            SQL = ""
            ' SQL is a class-level field being rebuilt here. The two ? markers are positional ADO
            ' parameters filled in by the Execute call below.
            SQL = SQL & "SELECT TOP 1 Pd_Folio, Cl_Cve_Cliente FROM Pedido "
            SQL = SQL & "WHERE "
            SQL = SQL & "   Pd_Tabla = ? AND "
            SQL = SQL & "   Pd_Documento = ? AND "
            SQL = SQL & "   Es_Cve_Estado = 'AC' "
            oComando.ActiveConnection = oVariables.Conexion
            oComando.CommandText = SQL
            ' The parameter array order must match the ? order: IdServicio fills Pd_Tabla, then
            ' Folio fills Pd_Documento.
            rR = oComando.Execute(, New Object() {oEncabezado.Item("IdServicio").InnerText, oEncabezado.Item("Folio").InnerText})
            ' No active order with that pair gives EOF. This case sets the numeric code 621, which
            ' the other failure paths in this method do not set.
            If rR.EOF Then
                oVariables.Conexion.RollbackTrans()
                nError = 621
                sError = "FacturarPedido();EL PEDIDO: " & oEncabezado.Item("Folio").InnerText & ", NO EXISTE"
                Return False
            End If
            ' TOP 1 without ORDER BY means that if several active rows match, only one of them is
            ' used.
            sPedido = rR.Fields.Item("Pd_Folio").Value.ToString
            sCliente = rR.Fields.Item("Cl_Cve_Cliente").Value.ToString
            rR.Close()

            ' The invoice folio is taken only after the order is confirmed to exist, so a missing
            ' order never touches the series.
            nFolio = GetFolioFactura(sSerie)
            If nFolio < 0 Then
                oVariables.Conexion.RollbackTrans()
                sError = "FacturarPedido();" & sError
                Return False
            End If
            sFolio = SetSerie(CStr(nFolio), sSerie)

            oFactura = New ventasPRO.Factura
            ' The client comes from the order row found above, so any Cliente element in the XML
            ' is not used here.
            If Not oFactura.Agregar_Encabezado(sFolio, sSerie, sCliente, oFunciones.FormatFH(oFunciones.GetDate)) Then
                oVariables.Conexion.RollbackTrans()
                sError = "FacturarPedido();" & oFactura.Error
                Return False
            End If

            'LAS LINEAS DE LA FACTURA SON LAS DEL PEDIDO
            oComando.CommandText = "SELECT Pr_Cve_Producto, Pdd_Cantidad, Pdd_Precio FROM Pedido_Detalle WHERE Pd_Folio = ? "
            ' The same command object is reused. It keeps its ActiveConnection, and only the text
            ' and the single parameter, the order folio, change.
            rR = oComando.Execute(, New Object() {sPedido})
            ' Each Pedido_Detalle row of the order becomes one invoice line. An order with no
            ' detail rows yields an invoice with a header only.
            While Not rR.EOF
                If Not oFactura.Agregar_Detalle(sFolio, rR.Fields.Item("Pr_Cve_Producto").Value.ToString, CDbl(rR.Fields.Item("Pdd_Cantidad").Value), CDbl(rR.Fields.Item("Pdd_Precio").Value)) Then
                    oVariables.Conexion.RollbackTrans()
                    sError = "FacturarPedido();" & oFactura.Error
                    Return False
                End If
                rR.MoveNext()
            End While
            rR.Close()

            ' As in Facturar, a failure here leaves sError as UpdateSerie set it, without this
            ' method's prefix.
            If Not UpdateSerie(nFolio, sSerie) Then
                oVariables.Conexion.RollbackTrans()
                Return False
            End If

            ' Closing the order runs inside the same transaction, so a failure to close rolls back
            ' the invoice as well.
            If CerrarPedido Then
                oPedido = New pedidosPRO.Pedido
                If Not oPedido.Cerrar_Pedido(sPedido) Then
                    oVariables.Conexion.RollbackTrans()
                    sError = "FacturarPedido();" & oPedido.Error
                    Return False
                End If
            End If

            ' A failed stamp does not roll back. The method still commits and reports success, but
            ' unlike Facturar its message does not mention the missing stamp.
            sComprobante = oFactura.Timbrar(sFolio)
            bFirmado = (sComprobante <> "")

            oVariables.Conexion.CommitTrans()
        Catch ex As System.Exception
            oVariables.Conexion.RollbackTrans()
            sError = "FacturarPedido();" & ex.Message
            Return False
        End Try

        ' The message reports both the order folio from the database and the new invoice folio.
        sError = "SE FACTURO EL PEDIDO: " & sPedido & ", FACTURA: " & sFolio
        Return True

    End Function

    ''' <summary>
    ''' Inserts or updates a client. It first checks whether Cl_Cve_Cliente exists, then passes Not
    ''' xExiste to AddCliente so the same call handles both cases.
    ''' </summary>
    Private Function Cliente(ByVal oDocumento As XmlNode) As Boolean

        Dim oEncabezado As XmlNode
        Dim oCatalogo As CatalogosPro.Catalogos
        Dim oComando As New ADODB.Command
        Dim rR As ADODB.Recordset
        Dim xExiste As Boolean

        sError = ""
        Try
            oVariables.Conexion.BeginTrans()
            oEncabezado = oDocumento.SelectSingleNode("Encabezado")

            oComando.ActiveConnection = oVariables.Conexion
            oComando.CommandText = "SELECT Cl_Cve_Cliente FROM Cliente WHERE Cl_Cve_Cliente = ? "
            ' The key lookup uses a positional parameter bound to the Cliente text.
            rR = oComando.Execute(, New Object() {oEncabezado.Item("Cliente").InnerText})
            ' EOF means no row, so xExiste is True only when the client key is already stored.
            xExiste = Not rR.EOF
            rR.Close()

            Dim Cli As New CatalogosPro.tCliente
            Cli.Cl_Cve_Cliente = oEncabezado.Item("Cliente").InnerText
            Cli.Cl_Descripcion = oEncabezado.Item("Descripcion").InnerText
            Cli.Cl_RFC = oEncabezado.Item("RFC").InnerText
            Cli.Es_Cve_Estado = oEncabezado.Item("Estatus").InnerText

            oCatalogo = New CatalogosPro.Catalogos
            ' The second argument is True for a new client and False for an existing one. For
            ' example, a key already in Cliente gives xExiste True, passes False, and reports SE
            ' ACTUALIZO.
            If Not oCatalogo.AddCliente(Cli, Not xExiste) Then
                oVariables.Conexion.RollbackTrans()
                sError = "Cliente();" & oCatalogo.Error
                Return False
            End If

            oVariables.Conexion.CommitTrans()
        Catch ex As System.Exception
            oVariables.Conexion.RollbackTrans()
            sError = "Cliente();" & ex.Message
            Return False
        End Try

        ' oEncabezado is still in scope after the Try block, so the message repeats the client key
        ' from the XML.
        If xExiste Then
            sError = "SE ACTUALIZO EL CLIENTE: " & oEncabezado.Item("Cliente").InnerText
        Else
            sError = "SE REGISTRO EL CLIENTE: " & oEncabezado.Item("Cliente").InnerText
        End If
        Return True

    End Function

    ''' <summary>
    ''' Registers a sale under a new VENTA key. Sucursal and Cliente come from Encabezado, and each
    ''' Detalle line gives Producto, Cantidad and Precio.
    ''' </summary>
    Private Function GenerarVenta(ByVal oDocumento As XmlNode) As Boolean

        Dim oEncabezado As XmlNode
        Dim oVenta As ventasPRO.Venta
        Dim sFolio As String

        sError = ""
        Try
            oVariables.Conexion.BeginTrans()
            oEncabezado = oDocumento.SelectSingleNode("Encabezado")
            sFolio = oFunciones.GetDBKey("", "VENTA").ToString

            oVenta = New ventasPRO.Venta
            ' The sale date is taken from the current date, not from the document.
            If Not oVenta.Agregar_Encabezado(sFolio, oEncabezado.Item("Sucursal").InnerText, oEncabezado.Item("Cliente").InnerText, oFunciones.FormatFH(oFunciones.GetDate)) Then
                oVariables.Conexion.RollbackTrans()
                sError = "GenerarVenta();" & oVenta.Error
                Return False
            End If

            For Each oLinea As XmlNode In oDocumento.SelectSingleNode("Detalle").ChildNodes
                If Not oVenta.Agregar_Detalle(sFolio, oLinea.Item("Producto").InnerText, CDbl(oLinea.Item("Cantidad").InnerText), CDbl(oLinea.Item("Precio").InnerText)) Then
                    oVariables.Conexion.RollbackTrans()
                    sError = "GenerarVenta();" & oVenta.Error
                    Return False
                End If
            Next

            oVariables.Conexion.CommitTrans()
        Catch ex As System.Exception
            oVariables.Conexion.RollbackTrans()
            sError = "GenerarVenta();" & ex.Message
            Return False
        End Try

        sError = "SE REGISTRO LA VENTA: " & sFolio
        Return True

    End Function

    ''' <summary>
    ''' Plain transfer: each Detalle line carries a Cantidad and no serial number.
    ''' </summary>
    Private Function Traspaso(ByVal oDocumento As XmlNode) As Boolean
        Return Guardar_Traspaso(oDocumento, False)
    End Function

    ''' <summary>
    ''' Serialized transfer: each Detalle line carries a Serie and counts as one piece.
    ''' </summary>
    Private Function Traspaso_Serie(ByVal oDocumento As XmlNode) As Boolean
        Return Guardar_Traspaso(oDocumento, True)
    End Function

    ''' <summary>
    ''' Shared body for both transfer kinds. bSerie only changes how each line's quantity and serial
    ''' are read, and both kinds use the same TRASPASO key, header and "Traspaso();" message prefix.
    ''' </summary>
    Private Function Guardar_Traspaso(ByVal oDocumento As XmlNode, ByVal bSerie As Boolean) As Boolean

        'EN EL TRASPASO POR SERIE CADA LINEA ES UNA PIEZA CON SU NUMERO DE SERIE
        Dim oEncabezado As XmlNode
        Dim oTraspaso As traspasoPRO.Traspaso
        Dim sFolio As String
        Dim sSerie As String
        Dim nCantidad As Double

        sError = ""
        Try
            oVariables.Conexion.BeginTrans()
            oEncabezado = oDocumento.SelectSingleNode("Encabezado")
            sFolio = oFunciones.GetDBKey("", "TRASPASO").ToString

            oTraspaso = New traspasoPRO.Traspaso
            ' The header needs all four origin and destination elements. A missing one throws and
            ' rolls back.
            If Not oTraspaso.Agregar_Encabezado(sFolio, oEncabezado.Item("SucursalOrigen").InnerText, oEncabezado.Item("AlmacenOrigen").InnerText,
                                                oEncabezado.Item("SucursalDestino").InnerText, oEncabezado.Item("AlmacenDestino").InnerText, oFunciones.FormatFH(oFunciones.GetDate)) Then
                oVariables.Conexion.RollbackTrans()
                sError = "Traspaso();" & oTraspaso.Error
                Return False
            End If

            For Each oLinea As XmlNode In oDocumento.SelectSingleNode("Detalle").ChildNodes
                ' Both values are reset on every line so one line's serial or quantity cannot
                ' carry into the next.
                sSerie = ""
                nCantidad = 1
                ' For example, a plain line with Producto A and Cantidad 3 sends (folio, A, 3,
                ' ""). A serialized line with Serie X sends (folio, A, 1, "X"), and any Cantidad
                ' element is ignored.
                If bSerie Then
                    sSerie = oLinea.Item("Serie").InnerText
                Else
                    nCantidad = CDbl(oLinea.Item("Cantidad").InnerText)
                End If
                If Not oTraspaso.Agregar_Detalle(sFolio, oLinea.Item("Producto").InnerText, nCantidad, sSerie) Then
                    oVariables.Conexion.RollbackTrans()
                    sError = "Traspaso();" & oTraspaso.Error
                    Return False
                End If
            Next

            oVariables.Conexion.CommitTrans()
        Catch ex As System.Exception
            oVariables.Conexion.RollbackTrans()
            sError = "Traspaso();" & ex.Message
            Return False
        End Try

        sError = "SE REGISTRO EL TRASPASO: " & sFolio
        Return True

    End Function

    ''' <summary>
    ''' Records a serialized stock movement of a given Tipo in one Sucursal and Almacen. Each
    ''' Detalle line adds one product serial number.
    ''' </summary>
    Private Function Movimiento_Serie(ByVal oDocumento As XmlNode) As Boolean

        Dim oEncabezado As XmlNode
        Dim oMovimiento As movPRO.Movimiento
        Dim sFolio As String

        sError = ""
        ' nError starts at 1 and is cleared only at the very end, so every failure path, including
        ' the Catch block, leaves it at 1.
        nError = 1
        Try
            oVariables.Conexion.BeginTrans()
            oEncabezado = oDocumento.SelectSingleNode("Encabezado")
            sFolio = oFunciones.GetDBKey("", "MOVIMIENTO").ToString

            oMovimiento = New movPRO.Movimiento
            ' Tipo is uppercased before being passed, so lowercase input reaches the component in
            ' capitals.
            If Not oMovimiento.Agregar_Encabezado(sFolio, oEncabezado.Item("Tipo").InnerText.ToUpper, oEncabezado.Item("Sucursal").InnerText,
                                                  oEncabezado.Item("Almacen").InnerText, oFunciones.FormatFH(oFunciones.GetDate)) Then
                oVariables.Conexion.RollbackTrans()
                sError = "Movimiento_Serie();" & oMovimiento.Error
                Return False
            End If

            For Each oLinea As XmlNode In oDocumento.SelectSingleNode("Detalle").ChildNodes
                ' Lines carry no quantity; each line is one product and serial pair.
                If Not oMovimiento.Agregar_Serie(sFolio, oLinea.Item("Producto").InnerText, oLinea.Item("Serie").InnerText) Then
                    oVariables.Conexion.RollbackTrans()
                    sError = "Movimiento_Serie();" & oMovimiento.Error
                    Return False
                End If
            Next

            oVariables.Conexion.CommitTrans()
        Catch ex As System.Exception
            oVariables.Conexion.RollbackTrans()
            sError = "Movimiento_Serie();" & ex.Message
            Return False
        End Try

        ' Reaching here means the commit ran, so nError is set to 0.
        nError = 0
        sError = "SE REGISTRO EL MOVIMIENTO: " & sFolio
        Return True

    End Function

    ''' <summary>
    ''' Registers a call-center order under a new CALL_CENTER_PEDIDO key, adds its lines, and writes
    ''' a PEDIDO RECIBIDO log entry before committing. nError follows the same 1-until-success
    ''' pattern as Movimiento_Serie.
    ''' </summary>
    Private Function Call_Center_Pedido(ByVal oDocumento As XmlNode) As Boolean

        Dim oEncabezado As XmlNode
        Dim oCcp As callcenterPedidoPro.CallcenterPedido
        Dim sFolio As String
        Dim sSucursal As String

        sError = ""
        nError = 1
        Try
            oVariables.Conexion.BeginTrans()
            oEncabezado = oDocumento.SelectSingleNode("Encabezado")
            ' The branch is read once because it is used both in the header and in the log call.
            sSucursal = oEncabezado.Item("Sucursal").InnerText
            sFolio = oFunciones.GetDBKey("", "CALL_CENTER_PEDIDO").ToString

            oCcp = New callcenterPedidoPro.CallcenterPedido
            If Not oCcp.Agregar_Encabezado(sFolio, oEncabezado.Item("IdServicio").InnerText, oEncabezado.Item("Folio").InnerText, sSucursal,
                                           oEncabezado.Item("Cliente").InnerText, oEncabezado.Item("FormaPago").InnerText, oFunciones.FormatFH(oFunciones.GetDate)) Then
                oVariables.Conexion.RollbackTrans()
                sError = "Call_Center_Pedido();" & oCcp.Error
                Return False
            End If

            For Each oLinea As XmlNode In oDocumento.SelectSingleNode("Detalle").ChildNodes
                If Not oCcp.Agregar_Detalle(sFolio, oLinea.Item("Producto").InnerText, CDbl(oLinea.Item("Cantidad").InnerText), CDbl(oLinea.Item("Precio").InnerText)) Then
                    oVariables.Conexion.RollbackTrans()
                    sError = "Call_Center_Pedido();" & oCcp.Error
                    Return False
                End If
            Next

            ' The log entry runs before CommitTrans. If it throws, the Catch block rolls back the
            ' order. The log is keyed by the branch, a branch call-center folio, and the new order
            ' folio.
            oFunciones.CallCenterLog(sSucursal, oFunciones.GetCallCenterFolio(sSucursal), "PEDIDO RECIBIDO",
                  "CALL_CENTER_PEDIDO", sFolio, "ESTADO-AC")

            oVariables.Conexion.CommitTrans()
        Catch ex As System.Exception
            oVariables.Conexion.RollbackTrans()
            sError = "Call_Center_Pedido();" & ex.Message
            Return False
        End Try

        nError = 0
        sError = "SE REGISTRO EL PEDIDO: " & sFolio
        Return True

    End Function

    ''' <summary>
    ''' Books one or more rooms under a single RESERVACION folio. No header row is written; each
    ''' Detalle line names a room.
    ''' </summary>
    Private Function Reservar_Habitacion(ByVal oDocumento As XmlNode) As Boolean

        Dim oEncabezado As XmlNode
        Dim oHo As hoteleriaPRO.Hoteleria
        Dim sFolio As String

        sError = ""
        nError = 1
        Try
            oVariables.Conexion.BeginTrans()
            oEncabezado = oDocumento.SelectSingleNode("Encabezado")
            sFolio = oFunciones.GetDBKey("", "RESERVACION").ToString

            oHo = New hoteleriaPRO.Hoteleria
            ' An empty Detalle reserves nothing but still commits and reports success with the new
            ' folio.
            For Each oLinea As XmlNode In oDocumento.SelectSingleNode("Detalle").ChildNodes
                ' Client, dates, adults and minors come from Encabezado, so every room in the
                ' document gets the same values. CDate follows the current culture, and CShort
                ' throws above 32767. Both failures are caught and roll back the rooms already
                ' reserved.
                If Not oHo.Reservar(sFolio, oLinea.Item("Habitacion").InnerText, oEncabezado.Item("Cliente").InnerText,
                                    CDate(oEncabezado.Item("FechaI").InnerText), CDate(oEncabezado.Item("FechaF").InnerText),
                                    CShort(oEncabezado.Item("Adultos").InnerText), CShort(oEncabezado.Item("Menores").InnerText)) Then
                    oVariables.Conexion.RollbackTrans()
                    sError = "Reservar_Habitacion();" & oHo.Error
                    Return False
                End If
            Next

            oVariables.Conexion.CommitTrans()
        Catch ex As System.Exception
            oVariables.Conexion.RollbackTrans()
            sError = "Reservar_Habitacion();" & ex.Message
            Return False
        End Try

        ' nError becomes 0 only after the commit, matching the other handlers that set it to 1 at
        ' entry.
        nError = 0
        sError = "SE REGISTRO LA RESERVACION: " & sFolio
        Return True

    End Function

End Class
