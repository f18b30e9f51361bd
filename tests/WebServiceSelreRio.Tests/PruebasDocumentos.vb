' Pruebas de RecibeDocumento y CancelaDocumento por HTTP: cada tipo de documento con su efecto en la base de la
' empresa, y los rechazos (el documento con error no deja nada escrito: la transacción se deshace).
Public Class PruebasDocumentos
    Implements IClassFixture(Of Servicio)

    ''' <summary>
    ''' Both lines together cost 2 × 10.5 + 1 × 1500 = 1521. The document-level tests below compare
    ''' that total against invoices, orders, sales and call-center orders.
    ''' </summary>
    Private Const Lineas As String = "<Detalle><Linea><Producto>P001</Producto><Cantidad>2</Cantidad><Precio>10.5</Precio></Linea>" &
                                     "<Linea><Producto>P002</Producto><Cantidad>1</Cantidad><Precio>1500</Precio></Linea></Detalle>"
    ''' <summary>
    ''' The first line is valid and the second names an unknown product. A rejection can therefore
    ''' only leave no rows if the write of the first line is undone along with the rest.
    ''' </summary>
    Private Const LineaMala As String = "<Detalle><Linea><Producto>P001</Producto><Cantidad>2</Cantidad><Precio>10.5</Precio></Linea>" &
                                        "<Linea><Producto>NOEXISTE</Producto><Cantidad>1</Cantidad><Precio>1</Precio></Linea></Detalle>"
    ''' <summary>
    ''' Moves stock from branch 01 to branch 02, using warehouse 01 on both sides. The transfer
    ''' tests check quantities at the two branches through Existencia.
    ''' </summary>
    Private Const Origen As String = "<SucursalOrigen>01</SucursalOrigen><AlmacenOrigen>01</AlmacenOrigen><SucursalDestino>02</SucursalDestino><AlmacenDestino>01</AlmacenDestino>"

    ''' <summary>
    ''' Sends a document of the given type, built by the fixture, to RecibeDocumento. It returns the
    ''' parsed Respuesta.
    ''' </summary>
    Private Shared Function Recibe(Tipo As String, Contenido As String) As XmlDocument
        Return Servicio.Llamar("RecibeDocumento", "DOCUMENTO", Servicio.Documento(Tipo, Contenido))
    End Function

    ''' <summary>
    ''' Wraps only a header in the document, since the cancellations here carry no Detalle.
    ''' </summary>
    Private Shared Function Cancela(Tipo As String, Encabezado As String) As XmlDocument
        Return Servicio.Llamar("CancelaDocumento", "DOCUMENTO", Servicio.Documento(Tipo, "<Encabezado>" & Encabezado & "</Encabezado>"))
    End Function

    ''' <summary>
    ''' Tests in PruebasServicios reuse this, Aceptado and Rechazado to read replies from the other
    ''' service methods.
    ''' </summary>
    Friend Shared Function Mensaje(r As XmlDocument) As String
        Return r.SelectSingleNode("/Respuesta/Mensaje").InnerText
    End Function

    ''' <summary>
    ''' The message is passed as the failure text, so a rejected document shows why it failed
    ''' instead of a bare false.
    ''' </summary>
    Friend Shared Sub Aceptado(r As XmlDocument)
        Assert.True(r.DocumentElement.GetAttribute("status") = "ACEPTADO", Mensaje(r))
    End Sub

    ''' <summary>
    ''' Containment rather than equality is used because some messages carry extra text around the
    ''' expected part.
    ''' </summary>
    Friend Shared Sub Rechazado(r As XmlDocument, Texto As String)
        Assert.Equal("RECHAZADO", r.DocumentElement.GetAttribute("status"))
        Assert.Contains(Texto, Mensaje(r))
    End Sub

    ''' <summary>El folio con que contesta "SE REGISTRO ...: folio".</summary>
    Private Shared Function Folio(r As XmlDocument) As String
        ' Acceptance is checked first, so a failure reports the service's message instead of a
        ' meaningless folio. For example, "SE REGISTRO EL PRODUCTO: P100" splits on ':' to give
        ' "P100".
        Aceptado(r)
        Return Mensaje(r).Split(":"c).Last.Trim
    End Function

    ''' <summary>
    ''' Prefixes COUNT(*) to the FROM/WHERE clause the caller passes.
    ''' </summary>
    Private Shared Function Cuenta(Sql As String) As Integer
        Return CInt(Servicio.Valor("SELECT COUNT(*) " & Sql))
    End Function

    <Fact>
    Public Sub Producto_se_registra_y_despues_se_actualiza_con_sus_impuestos()
        ' Only the description and Impuesto3 vary between calls. With "MARTILLO" the document
        ' lists IVA and IEPS, and with any other description only IVA. Impuesto2 and Impuesto4
        ' stay empty.
        Dim Doc = Function(Desc As String) "<Encabezado><Producto>P100</Producto><ClaveCorta>M1</ClaveCorta><Descripcion>" & Desc & "</Descripcion><Barras>7501234567890</Barras>" &
            "<DescripcionCorta>MART</DescripcionCorta><NumeroParte>NP</NumeroParte><UnidadVenta>PZA</UnidadVenta><UnidadCompra>PZA</UnidadCompra><UnidadTransferencia>PZA</UnidadTransferencia>" &
            "<UnidadControl1>PZA</UnidadControl1><UnidadControl2>CAJ</UnidadControl2><UnidadCosto>PZA</UnidadCosto><TipoCosteo>P</TipoCosteo><TipoProducto>01</TipoProducto>" &
            "<Categoria>C1</Categoria><Departamento>D1</Departamento><Marca>M1</Marca><Linea>L1</Linea><Familia>F1</Familia><SubFamilia>S1</SubFamilia><Comprador>CO</Comprador>" &
            "<Proveedor>PV</Proveedor><Precio1>12.5</Precio1><Precio2>12</Precio2><Precio3>11</Precio3><Precio4>10</Precio4><Precio5>9</Precio5><Estatus>AC</Estatus>" &
            "<Impuesto1>IVA</Impuesto1><Impuesto2></Impuesto2><Impuesto3>" & If(Desc = "MARTILLO", "IEPS", "") & "</Impuesto3><Impuesto4></Impuesto4></Encabezado>"
        Assert.Equal("SE REGISTRO EL PRODUCTO: P100", Mensaje(Recibe("PRODUCTO", Doc("MARTILLO"))))
        ' There are two tax rows, one each for IVA and IEPS. The empty Impuesto2 and Impuesto4 add
        ' none.
        Assert.Equal(2, Cuenta("FROM Impuesto_Grupo_Impuesto WHERE Pr_Cve_Producto = 'P100'"))
        Assert.Equal("SE ACTUALIZO EL PRODUCTO: P100", Mensaje(Recibe("PRODUCTO", Doc("MARTILLO GRANDE"))))
        ' Precio1 is 12.5 in both versions, so only the description changes on update.
        Assert.Equal("MARTILLO GRANDE|12.5", String.Join("|", Servicio.Consultar("SELECT Pr_Descripcion, Pr_Precio_1 FROM Producto WHERE Pr_Cve_Producto = 'P100'")(0)))
        ' The update drops IEPS from the document. This check expects the tax rows to follow,
        ' leaving the key shown.
        Assert.Equal("0011", Servicio.Valor("SELECT Im_Cve_Impuesto FROM Impuesto_Grupo_Impuesto WHERE Pr_Cve_Producto = 'P100'"))
    End Sub

    <Fact>
    Public Sub LoginCliente_acepta_la_contrasena_correcta_y_rechaza_otra()
        Assert.Equal("USUARIO CORRECTO", Mensaje(Recibe("LOGIN-CLIENTE", "")))
        ' The third and fourth arguments of Documento override the operator and password. A wrong
        ' password and an unknown operator each give their own message.
        Rechazado(Servicio.Llamar("RecibeDocumento", "DOCUMENTO", Servicio.Documento("LOGIN-CLIENTE", "", "WEB", "Otra.2024")), "CONTRASEÑA DEL OPERADOR ES INCORRECTA")
        Rechazado(Servicio.Llamar("RecibeDocumento", "DOCUMENTO", Servicio.Documento("LOGIN-CLIENTE", "", "NADIE")), "EL OPERADOR 'NADIE' ES INCORRECTO")
    End Sub

    <Fact>
    Public Sub ActualizaOrigenCallCenter_cambia_el_estado_y_la_tabla_de_sucursales()
        ' The document's Origen 800 is the Pd_Folio of a seeded call-center order. The comment is
        ' sent with every state.
        Dim Doc = Function(Estado As String) "<Encabezado><Estatus>" & Estado & "</Estatus><Origen>800</Origen><Pd_Folio>P-55</Pd_Folio><Comanda>K-9</Comanda><Chofer>JUAN</Chofer><Comentario>SIN EXISTENCIA</Comentario></Encabezado>"
        Aceptado(Recibe("ACTUALIZA_ORIGEN_CALL_CENTER", Doc("EN")))
        ' In state EN the cancellation reason is not stored even though the document carries a
        ' comment. The NULL column joins as empty text, hence "EN|".
        Assert.Equal("EN|", String.Join("|", Servicio.Consultar("SELECT Es_Cve_Estado, Pd_Motivo_Cancelacion FROM Call_Center_Pedido WHERE Pd_Folio = '800'")(0)))
        Assert.Equal("P-55|K-9|JUAN", String.Join("|", Servicio.Consultar("SELECT Pds_Folio_Pedido, Pds_Folio_Comanda, Pds_Chofer FROM Call_Center_Pedido_Folio_Sucursal WHERE Pd_Folio = '800'")(0)))
        Aceptado(Recibe("ACTUALIZA_ORIGEN_CALL_CENTER", Doc("CA")))
        Assert.Equal("CA|SIN EXISTENCIA", String.Join("|", Servicio.Consultar("SELECT Es_Cve_Estado, Pd_Motivo_Cancelacion FROM Call_Center_Pedido WHERE Pd_Folio = '800'")(0)))
        ' Exactly one log row is expected for the CA change.
        Assert.Equal(1, Cuenta("FROM Call_Center_Log WHERE Ccl_Documento = '800' AND Ccl_Valor = 'ESTADO-CA'"))
    End Sub

    <Fact>
    Public Sub FuelControl_guarda_cada_carga()
        ' Each Carga element becomes its own row in Carga, keyed here by the Carga attribute.
        Aceptado(Recibe("FUEL-CONTROL", "<Encabezado>" &
            "<Carga UDID='TEL-1' Fecha='2026-12-14 08:00' PrecioPorLitro='23.5' Carga='1' Kilometraje='1000' Rendimiento='12.5' Litros='40' DistanciaRecorrida='500' DiasTranscurridos='3' Latitud='19.43' Longitud='-99.13'/>" &
            "<Carga UDID='TEL-1' Fecha='2026-12-15 09:30' PrecioPorLitro='23.9' Carga='2' Kilometraje='1480' Rendimiento='12' Litros='40' DistanciaRecorrida='480' DiasTranscurridos='1' Latitud='19.44' Longitud='-99.14'/></Encabezado>"))
        Assert.Equal("1480|19.44", String.Join("|", Servicio.Consultar("SELECT Ca_Kilometraje, Ca_Latitud FROM Carga WHERE Ca_Carga = 2")(0)))
        Assert.Equal(2, Cuenta("FROM Carga WHERE Ca_Udid = 'TEL-1'"))
    End Sub

    <Fact>
    Public Sub Un_documento_vacio_o_de_tipo_desconocido_se_rechaza()
        ' A body of a single space is not XML and is rejected before any type is looked at.
        Rechazado(Servicio.Llamar("RecibeDocumento", "DOCUMENTO", " "), "DEBE ENVIAR UN DOCUMENTO EN FORMATO XML")
        Rechazado(Recibe("RECETA", ""), "NO SE RECONOCE EL TIPO DE DOCUMENTO RECETA")
        'UNA EMPRESA QUE NO EXISTE: EL ERROR ES EL DE LA CONEXION
        Rechazado(Servicio.Llamar("RecibeDocumento", "DOCUMENTO", Servicio.Documento("CLIENTE", "").Replace(Servicio.Empresa, "NOEXISTE")), "Conexion(6.07)")
    End Sub

    <Fact>
    Public Sub Sin_la_contrasena_del_operador_no_se_procesa_ningun_documento()
        ' The content is empty for every type. Getting the password message for each one shows the
        ' operator check runs before any content validation.
        For Each Tipo In {"ORDEN-COMPRA", "PEDIDO", "FACTURA-PEDIDO", "CLIENTE", "PRODUCTO", "TRASPASO", "TRASPASO-SERIE", "MOVIMIENTO-SERIE", "CALL_CENTER_PEDIDO", "ACTUALIZA_ORIGEN_CALL_CENTER", "FUEL-CONTROL"}
            Rechazado(Servicio.Llamar("RecibeDocumento", "DOCUMENTO", Servicio.Documento(Tipo, "", "WEB", "Otra.2024")), "LA CONTRASEÑA DEL OPERADOR ES INCORRECTA")
        Next
    End Sub

    <Fact>
    Public Sub Factura_toma_el_folio_de_su_serie_y_contesta_con_el_comprobante()
        ' The next folio of series A is read first, so the expected folio doesn't depend on
        ' invoices other facts may already have issued.
        Dim n As Integer = CInt(Servicio.Valor("SELECT Fs_Folio FROM Factura_Serie WHERE Fs_Cve_Factura_Serie = 'A'"))
        Dim r = Recibe("FACTURA", "<Encabezado><Serie>A</Serie><Cliente>C001</Cliente></Encabezado>" & Lineas)
        ' The folio is the series letter plus the counter padded to nine digits. For example, n =
        ' 1 gives "A000000001".
        Dim Fc As String = "A" & Format(n, "000000000")
        Assert.Equal(Fc, Folio(r))
        Assert.Equal("INFORMACION", r.SelectSingleNode("/Respuesta/Mensaje/@Tipo").Value)
        ' The stamped comprobante is returned in the reply, and its Total attribute equals the
        ' 1521 of Lineas.
        Assert.Contains("Total=""1521""", r.SelectSingleNode("/Respuesta/Comprobante").InnerText)
        Assert.Equal("1521", Servicio.Valor("SELECT Fc_Total FROM Factura_Encabezado WHERE Fc_Folio = '" & Fc & "'"))
        Assert.Equal(2, Cuenta("FROM Factura_Detalle WHERE Fc_Folio = '" & Fc & "'"))
        ' Accepting the invoice advances the series counter by exactly one.
        Assert.Equal(CStr(n + 1), Servicio.Valor("SELECT Fs_Folio FROM Factura_Serie WHERE Fs_Cve_Factura_Serie = 'A'"))
    End Sub

    <Fact>
    Public Sub Factura_con_serie_o_producto_que_no_existen_no_escribe_nada()
        ' Both the header count and the series counter are captured before the two rejected
        ' invoices.
        Dim Antes As Integer = Cuenta("FROM Factura_Encabezado")
        Dim Serie As String = Servicio.Valor("SELECT Fs_Folio FROM Factura_Serie WHERE Fs_Cve_Factura_Serie = 'A'")
        ' An unknown series fails before any row is written.
        Rechazado(Recibe("FACTURA", "<Encabezado><Serie>Z</Serie><Cliente>C001</Cliente></Encabezado>" & Lineas), "LA SERIE DIGITAL: Z, NO EXISTE")
        ' This rejection comes after the valid P001 line. An unchanged count and counter show that
        ' header, detail and counter increment are all rolled back.
        Rechazado(Recibe("FACTURA", "<Encabezado><Serie>A</Serie><Cliente>C001</Cliente></Encabezado>" & LineaMala), "EL PRODUCTO: NOEXISTE, NO EXISTE")
        Assert.Equal(Antes, Cuenta("FROM Factura_Encabezado"))
        Assert.Equal(Serie, Servicio.Valor("SELECT Fs_Folio FROM Factura_Serie WHERE Fs_Cve_Factura_Serie = 'A'"))
    End Sub

    <Fact>
    Public Sub OrdenCompra_queda_por_autorizar_y_sin_producto_se_deshace()
        ' Cost 50 × 5 + 2 × 1000 = 2250. The order is stored in state PXA with the operator as
        ' Oper_Alta.
        Dim Oc As String = Folio(Recibe("ORDEN-COMPRA", "<Encabezado><Proveedor>PV1</Proveedor><Comentario>REPOSICION</Comentario></Encabezado>" &
            "<Detalle><Linea><Producto>P001</Producto><Cantidad>50</Cantidad><Costo>5</Costo></Linea><Linea><Producto>P002</Producto><Cantidad>2</Cantidad><Costo>1000</Costo></Linea></Detalle>"))
        'LA CONSULTA DE LAS AUTORIZACIONES DE WsAppMobile
        Assert.Equal("REPOSICION|WEB|2250", String.Join("|", Servicio.Consultar("SELECT Oc_Comentario, Oper_Alta, Oc_Total FROM Orden_Compra WHERE Es_Cve_Estado = 'PXA' AND Oc_Folio = '" & Oc & "'")(0)))
        ' The valid P001 line precedes the unknown product, so rollback must remove it.
        Rechazado(Recibe("ORDEN-COMPRA", "<Encabezado><Proveedor>PV1</Proveedor><Comentario>MAL</Comentario></Encabezado>" &
            "<Detalle><Linea><Producto>P001</Producto><Cantidad>1</Cantidad><Costo>5</Costo></Linea><Linea><Producto>NOEXISTE</Producto><Cantidad>1</Cantidad><Costo>5</Costo></Linea></Detalle>"), "EL PRODUCTO: NOEXISTE, NO EXISTE")
        Assert.Equal(0, Cuenta("FROM Orden_Compra WHERE Oc_Comentario = 'MAL'"))
        ' This counts across the whole detail table. It relies on the seed data having none, so
        ' only the two lines of the accepted order remain.
        Assert.Equal(2, Cuenta("FROM Orden_Compra_Detalle"))
    End Sub

    <Fact>
    Public Sub Pedido_se_registra_y_CancelaDocumento_lo_cancela_una_vez()
        ' The order is located later by IdServicio and the external Folio W-10, not by the
        ' internal folio the reply returns.
        Dim Pd As String = Folio(Recibe("PEDIDO", "<Encabezado><IdServicio>TIENDA</IdServicio><Folio>W-10</Folio><Cliente>C001</Cliente></Encabezado>" & Lineas))
        Assert.Equal("AC|1521", String.Join("|", Servicio.Consultar("SELECT Es_Cve_Estado, Pd_Total FROM Pedido WHERE Pd_Folio = '" & Pd & "'")(0)))
        ' A cancellation with a wrong password must leave the order active, as checked on the next
        ' line.
        Rechazado(Servicio.Llamar("CancelaDocumento", "DOCUMENTO", Servicio.Documento("PEDIDO", "<Encabezado><IdServicio>TIENDA</IdServicio><Folio>W-10</Folio></Encabezado>", "WEB", "Otra.2024")), "LA CONTRASEÑA DEL OPERADOR ES INCORRECTA")
        Assert.Equal("AC", Servicio.Valor("SELECT Es_Cve_Estado FROM Pedido WHERE Pd_Folio = '" & Pd & "'"))
        ' Success names the internal folio, while the repeat and not-found messages below name the
        ' IdServicio. These checks compare only the message, not the status.
        Assert.Equal("SE CANCELO EL PEDIDO: " & Pd, Mensaje(Cancela("PEDIDO", "<IdServicio>TIENDA</IdServicio><Folio>W-10</Folio>")))
        Assert.Equal("CA", Servicio.Valor("SELECT Es_Cve_Estado FROM Pedido WHERE Pd_Folio = '" & Pd & "'"))
        Assert.Equal("EL PEDIDO: TIENDA, YA FUE CANCELADO", Mensaje(Cancela("PEDIDO", "<IdServicio>TIENDA</IdServicio><Folio>W-10</Folio>")))
        Assert.Equal("EL PEDIDO: TIENDA, NO EXISTE", Mensaje(Cancela("PEDIDO", "<IdServicio>TIENDA</IdServicio><Folio>W-99</Folio>")))
        ' An unknown client rejects the order. No row with the external folio W-11 may remain,
        ' since the external folio is stored in Pd_Documento.
        Rechazado(Recibe("PEDIDO", "<Encabezado><IdServicio>TIENDA</IdServicio><Folio>W-11</Folio><Cliente>NADIE</Cliente></Encabezado>" & Lineas), "EL CLIENTE: NADIE, NO EXISTE")
        Assert.Equal(0, Cuenta("FROM Pedido WHERE Pd_Documento = 'W-11'"))
    End Sub

    <Fact>
    Public Sub FacturaPedido_factura_las_lineas_del_pedido_y_lo_cierra()
        ' The order created here is invoiced by IdServicio and Folio, and CerrarPedido=SI closes
        ' it afterwards.
        Dim Pd As String = Folio(Recibe("PEDIDO", "<Encabezado><IdServicio>TIENDA</IdServicio><Folio>W-20</Folio><Cliente>C001</Cliente></Encabezado>" & Lineas))
        Dim Doc As String = "<Encabezado><IdServicio>TIENDA</IdServicio><Folio>W-20</Folio><Serie>A</Serie><CerrarPedido>SI</CerrarPedido></Encabezado>"
        Dim r = Recibe("FACTURA-PEDIDO", Doc)
        Aceptado(r)
        ' The invoice folio is taken as the last space-separated word of the message, not after a
        ' colon as in Folio.
        Dim Fc As String = Mensaje(r).Split(" "c).Last
        Assert.Equal("C001|1521", String.Join("|", Servicio.Consultar("SELECT Cl_Cve_Cliente, Fc_Total FROM Factura_Encabezado WHERE Fc_Folio = '" & Fc & "'")(0)))
        ' After invoicing, the order moves to state CE and the invoice keeps its client and the
        ' 1521 total.
        Assert.Equal("CE", Servicio.Valor("SELECT Es_Cve_Estado FROM Pedido WHERE Pd_Folio = '" & Pd & "'"))
        ' Once closed, the same order is reported as not existing, so it can't be invoiced twice.
        Rechazado(Recibe("FACTURA-PEDIDO", Doc), "EL PEDIDO: W-20, NO EXISTE")
    End Sub

    <Fact>
    Public Sub Cliente_nuevo_se_registra_el_existente_se_actualiza()
        ' The same key sent twice decides between insert and update.
        Dim Doc = Function(Clave As String, Desc As String) "<Encabezado><Cliente>" & Clave & "</Cliente><Descripcion>" & Desc & "</Descripcion><RFC>XAXX010101000</RFC><Estatus>AC</Estatus></Encabezado>"
        Assert.Equal("SE REGISTRO EL CLIENTE: C100", Mensaje(Recibe("CLIENTE", Doc("C100", "FERRETERIA CENTRAL"))))
        Assert.Equal("SE ACTUALIZO EL CLIENTE: C100", Mensaje(Recibe("CLIENTE", Doc("C100", "FERRETERIA CENTRAL SA"))))
        Assert.Equal("FERRETERIA CENTRAL SA", Servicio.Valor("SELECT Cl_Descripcion FROM Cliente WHERE Cl_Cve_Cliente = 'C100'"))
        ' The description is entity-escaped inside the XML. The stored value must be the unescaped
        ' text, and this call's reply is not checked.
        Recibe("CLIENTE", Doc("C100", "PINTURAS &amp; BARNICES &lt;PB&gt;"))
        Assert.Equal("PINTURAS & BARNICES <PB>", Servicio.Valor("SELECT Cl_Descripcion FROM Cliente WHERE Cl_Cve_Cliente = 'C100'"))
        ' An empty description is rejected, and the new key C101 leaves no row.
        Rechazado(Recibe("CLIENTE", Doc("C101", "")), "EL CLIENTE DEBE TENER CLAVE Y DESCRIPCION")
        Assert.Equal(0, Cuenta("FROM Cliente WHERE Cl_Cve_Cliente = 'C101'"))
    End Sub

    <Fact>
    Public Sub Venta_se_registra_y_sin_cliente_se_rechaza()
        ' Lineas gives a total of 1521 and two detail rows.
        Dim Vt As String = Folio(Recibe("VENTA", "<Encabezado><Sucursal>01</Sucursal><Cliente>C001</Cliente></Encabezado>" & Lineas))
        Assert.Equal("1521", Servicio.Valor("SELECT Vt_Total FROM Venta WHERE Vt_Folio = '" & Vt & "'"))
        Assert.Equal(2, Cuenta("FROM Venta_Detalle WHERE Vt_Folio = '" & Vt & "'"))
        Rechazado(Recibe("VENTA", "<Encabezado><Sucursal>01</Sucursal><Cliente>NADIE</Cliente></Encabezado>" & Lineas), "EL CLIENTE: NADIE, NO EXISTE")
        ' This counts the whole Venta table. It assumes no seeded sales, so the only row is the
        ' accepted sale and the rejected one left nothing.
        Assert.Equal(1, Cuenta("FROM Venta"))
    End Sub

    ''' <summary>
    ''' The warehouse is fixed at 01 to match Origen. The quantity comes back as the text Valor
    ''' returns.
    ''' </summary>
    Private Shared Function Existencia(Sucursal As String, Producto As String) As String
        Return Servicio.Valor("SELECT Ex_Cantidad_Control_1 FROM Existencia WHERE Sc_Cve_Sucursal = '" & Sucursal & "' AND Al_Cve_Almacen = '01' AND Pr_Cve_Producto = '" & Producto & "'")
    End Function

    <Fact>
    Public Sub Traspaso_mueve_la_existencia_y_con_un_producto_que_no_existe_no_mueve_nada()
        ' Moving 30 leaves 70 at the origin, so it held 100 before, and 30 at the destination.
        Aceptado(Recibe("TRASPASO", "<Encabezado>" & Origen & "</Encabezado><Detalle><Linea><Producto>P001</Producto><Cantidad>30</Cantidad></Linea></Detalle>"))
        Assert.Equal("70", Existencia("01", "P001"))
        Assert.Equal("30", Existencia("02", "P001"))
        ' The valid P001 line of 5 comes first. The origin staying at 70 shows it was rolled back
        ' with the rejected line.
        Rechazado(Recibe("TRASPASO", "<Encabezado>" & Origen & "</Encabezado><Detalle><Linea><Producto>P001</Producto><Cantidad>5</Cantidad></Linea>" &
                                     "<Linea><Producto>NOEXISTE</Producto><Cantidad>5</Cantidad></Linea></Detalle>"), "EL PRODUCTO: NOEXISTE, NO EXISTE")
        Assert.Equal("70", Existencia("01", "P001"))
    End Sub

    <Fact>
    Public Sub TraspasoSerie_mueve_cada_pieza_y_rechaza_una_que_no_esta_en_el_origen()
        ' Each serial moves to the destination branch, and the destination stock of P002 counts
        ' the two pieces.
        Aceptado(Recibe("TRASPASO-SERIE", "<Encabezado>" & Origen & "</Encabezado><Detalle><Linea><Producto>P002</Producto><Serie>S-1</Serie></Linea>" &
                                          "<Linea><Producto>P002</Producto><Serie>S-2</Serie></Linea></Detalle>"))
        Assert.Equal(2, Cuenta("FROM Producto_Serie WHERE Sc_Cve_Sucursal = '02' AND Ps_Serie IN ('S-1', 'S-2')"))
        Assert.Equal("2", Existencia("02", "P002"))
        ' S-1 already sits at branch 02, so sending it again from branch 01 is rejected.
        Rechazado(Recibe("TRASPASO-SERIE", "<Encabezado>" & Origen & "</Encabezado><Detalle><Linea><Producto>P002</Producto><Serie>S-1</Serie></Linea></Detalle>"),
                  "LA SERIE: S-1 DEL PRODUCTO: P002, NO ESTA EN EL ALMACEN DE ORIGEN")
    End Sub

    <Fact>
    Public Sub MovimientoSerie_da_entrada_y_salida_y_una_serie_ajena_deshace_la_salida()
        ' Builds one line per serial for product P002, all at branch 01, warehouse 01.
        Dim Doc = Function(Tipo As String, Series As String()) "<Encabezado><Tipo>" & Tipo & "</Tipo><Sucursal>01</Sucursal><Almacen>01</Almacen></Encabezado><Detalle>" &
            String.Concat(Series.Select(Function(s) "<Linea><Producto>P002</Producto><Serie>" & s & "</Serie></Linea>")) & "</Detalle>"
        ' An entry registers both serials in state AC.
        Aceptado(Recibe("MOVIMIENTO-SERIE", Doc("ENTRADA", {"S-3", "S-4"})))
        Assert.Equal(2, Cuenta("FROM Producto_Serie WHERE Ps_Serie IN ('S-3', 'S-4') AND Es_Cve_Estado = 'AC'"))
        ' S-3 is valid and S-9 was never entered. The error's Numero is 1, and S-3 must still be
        ' AC, so its exit was undone.
        Dim r = Recibe("MOVIMIENTO-SERIE", Doc("SALIDA", {"S-3", "S-9"}))
        Rechazado(r, "LA SERIE: S-9 DEL PRODUCTO: P002, NO ESTA EN EL ALMACEN")
        Assert.Equal("1", r.SelectSingleNode("/Respuesta/Mensaje/@Numero").Value)
        Assert.Equal("AC", Servicio.Valor("SELECT Es_Cve_Estado FROM Producto_Serie WHERE Ps_Serie = 'S-3'"))
        ' A lone valid exit moves the serial to state BA.
        Aceptado(Recibe("MOVIMIENTO-SERIE", Doc("SALIDA", {"S-3"})))
        Assert.Equal("BA", Servicio.Valor("SELECT Es_Cve_Estado FROM Producto_Serie WHERE Ps_Serie = 'S-3'"))
    End Sub

    <Fact>
    Public Sub CallCenterPedido_se_registra_y_se_cancela_el_pedido_y_la_comanda()
        ' Builds a call-center order for IdServicio APP with the given external folio and detail.
        Dim Doc = Function(Folio As String, Det As String) "<Encabezado><IdServicio>APP</IdServicio><Folio>" & Folio & "</Folio><Sucursal>01</Sucursal><Cliente>C001</Cliente><FormaPago>EF</FormaPago></Encabezado>" & Det
        Dim Pd As String = Folio(Recibe("CALL_CENTER_PEDIDO", Doc("A-10", Lineas)))
        Assert.Equal("1521", Servicio.Valor("SELECT Pd_Total FROM Call_Center_Pedido WHERE Pd_Documento = 'A-10'"))
        ' Creating the order logs one ESTADO-AC entry against the internal folio.
        Assert.Equal(1, Cuenta("FROM Call_Center_Log WHERE Ccl_Documento = '" & Pd & "' AND Ccl_Valor = 'ESTADO-AC'"))
        ' This uses the line set whose second product doesn't exist. No order with external folio
        ' A-11 may be left.
        Rechazado(Recibe("CALL_CENTER_PEDIDO", Doc("A-11", LineaMala)), "EL PRODUCTO: NOEXISTE, NO EXISTE")
        Assert.Equal(0, Cuenta("FROM Call_Center_Pedido WHERE Pd_Documento = 'A-11'"))

        ' The Comentario of the cancellation becomes the stored Pd_Motivo_Cancelacion. All detail
        ' lines must leave state AC.
        Aceptado(Cancela("CALL_CENTER_PEDIDO", "<IdServicio>APP</IdServicio><Folio>A-10</Folio><Sucursal>01</Sucursal><FormaPago>EF</FormaPago><Comentario>YA NO</Comentario>"))
        Assert.Equal("CA|YA NO", String.Join("|", Servicio.Consultar("SELECT Es_Cve_Estado, Pd_Motivo_Cancelacion FROM Call_Center_Pedido WHERE Pd_Folio = '" & Pd & "'")(0)))
        Assert.Equal(0, Cuenta("FROM Call_Center_Pedido_Detalle WHERE Pd_Folio = '" & Pd & "' AND Es_Cve_Estado = 'AC'"))
        ' A second cancellation of the same order is rejected.
        Rechazado(Cancela("CALL_CENTER_PEDIDO", "<IdServicio>APP</IdServicio><Folio>A-10</Folio><Sucursal>01</Sucursal><FormaPago>EF</FormaPago>"), "EL PEDIDO NO EXISTE O YA FUE CANCELADO")
        ' Cancelling by comanda A-2 is expected to cancel the seeded order 801.
        Aceptado(Cancela("CALL_CENTER_PEDIDO_COMANDA", "<IdServicio>APP</IdServicio><Folio>A-2</Folio><Sucursal>01</Sucursal><FormaPago>EF</FormaPago>"))
        Assert.Equal("CA", Servicio.Valor("SELECT Es_Cve_Estado FROM Call_Center_Pedido WHERE Pd_Folio = '801'"))
    End Sub

    <Fact>
    Public Sub Reservacion_ocupa_la_habitacion_y_la_disponibilidad_cuenta_una_menos()
        ' Returns the availability message for one room over the same stay the reservation uses,
        ' varying only the adult count.
        Dim Disponibles = Function(Adultos As Integer) Mensaje(Recibe("DISPONIBILIDAD-HABITACION", "<Encabezado><Fecha>2027-01-01</Fecha><FechaI>2027-01-10</FechaI><FechaF>2027-01-12</FechaF>" &
            "<Adultos>" & Adultos & "</Adultos><Menores>0</Menores><Habitaciones>1</Habitaciones></Encabezado>"))
        Dim Reserva = Function(Habitaciones As String) Recibe("RESERVACION", "<Encabezado><Cliente>C001</Cliente><FechaI>2027-01-10</FechaI><FechaF>2027-01-12</FechaF><Adultos>3</Adultos><Menores>0</Menores></Encabezado><Detalle>" & Habitaciones & "</Detalle>")
        ' The listing is attribute text inside the message, with two spaces between the Notas and
        ' Precio attributes.
        Assert.Contains("Clave='H101'", Disponibles(2))
        Assert.Contains("Notas='DOS CAMAS'  Precio='2000'", Disponibles(2))
        ' Five adults fit no room.
        Assert.Contains("NO HAY HABITACIONES DISPONIBLES", Disponibles(5))
        ' A check-in day that doesn't exist in its month is rejected, with the message naming the
        ' availability routine.
        Rechazado(Recibe("DISPONIBILIDAD-HABITACION", "<Encabezado><Fecha>2027-01-01</Fecha><FechaI>2027-02-30</FechaI></Encabezado>"), "Get_Disponibilidad_Habitacion()")
        ' Reserving H101 removes it from the listing for the same dates, while H102 stays offered.
        Dim Rv As String = Folio(Reserva("<Linea><Habitacion>H101</Habitacion></Linea>"))
        Assert.Equal("2400", Servicio.Valor("SELECT Rv_Importe FROM Reservacion WHERE Rv_Folio = '" & Rv & "'"))
        Assert.DoesNotContain("Clave='H101'", Disponibles(2))
        Assert.Contains("Clave='H102'", Disponibles(2))
        ' H102 is valid but listed before the taken H101. No reservation for H102 may remain, so
        ' the first line was rolled back.
        Rechazado(Reserva("<Linea><Habitacion>H102</Habitacion></Linea><Linea><Habitacion>H101</Habitacion></Linea>"), "LA HABITACION: H101, NO ESTA DISPONIBLE EL 2027-01-10")
        Assert.Equal(0, Cuenta("FROM Reservacion WHERE Hb_Cve_Habitacion = 'H102'"))
    End Sub

End Class
