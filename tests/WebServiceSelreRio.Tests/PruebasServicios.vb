' Pruebas por HTTP de los otros métodos del servicio: monederos, consecutivos, seguimientos del CRM,
' impresoras y formatos.

Public Class PruebasServicios
    Implements IClassFixture(Of Servicio)

    ''' <summary>
    ''' Sends a wallet document of the given type to MonederoControl.
    ''' </summary>
    Private Shared Function Monedero(Tipo As String, Contenido As String) As XmlDocument
        Return Servicio.Llamar("MonederoControl", "DOCUMENTO", Servicio.Documento(Tipo, Contenido))
    End Function

    ''' <summary>
    ''' Returns the balance as the reply's message text.
    ''' </summary>
    Private Shared Function Saldo(Clave As String) As String
        Return PruebasDocumentos.Mensaje(Monedero("MONEDERO-SALDO", "<Monedero>" & Clave & "</Monedero>"))
    End Function

    ''' <summary>
    ''' Wallet M001 against table VENTA. Tipo 0 adds the amount and 1 subtracts it, as the balances
    ''' below show.
    ''' </summary>
    Private Shared Function Movimiento(Documento As String, Importe As String, Tipo As String) As XmlDocument
        Return Monedero("MONEDERO-MOVIMIENTO", "<Monedero>M001</Monedero><Tabla>VENTA</Tabla><Documento>" & Documento & "</Documento><Fecha>2026-12-15</Fecha>" &
                        "<Referencia>R1</Referencia><Importe>" & Importe & "</Importe><Tipo>" & Tipo & "</Tipo><Comentario>PRUEBA</Comentario>")
    End Function

    <Fact>
    Public Sub Monedero_abona_carga_cancela_y_asigna_cliente()
        Assert.Equal("0", Saldo("M001"))
        PruebasDocumentos.Aceptado(Movimiento("1", "100.5", "0"))
        PruebasDocumentos.Aceptado(Movimiento("2", "30", "1"))
        ' 100.5 credited minus 30 charged leaves 70.5.
        Assert.Equal("70.5", Saldo("M001"))
        ' A charge of 1000 exceeds the 70.5 balance and is rejected with error number 629.
        Dim r = Movimiento("3", "1000", "1")
        PruebasDocumentos.Rechazado(r, "SALDO INSUFICIENTE")
        Assert.Equal("629", r.SelectSingleNode("/Respuesta/Mensaje/@Numero").Value)
        ' A Tipo other than 0 or 1 is refused.
        PruebasDocumentos.Rechazado(Movimiento("3", "1", "7"), "EL NODO TIPO SOLO PUEDE CONTENER TIPO 0 o 1")
        PruebasDocumentos.Rechazado(Servicio.Llamar("MonederoControl", "DOCUMENTO", Servicio.Documento("MONEDERO-SALDO", "<Monedero>M001</Monedero>", "WEB", "Otra.2024")), "LA CONTRASEÑA DEL OPERADOR ES INCORRECTA")

        ' This cancels the payment of document 2, the 30 charge, restoring 100.5. A repeat finds
        ' no payments left.
        PruebasDocumentos.Aceptado(Monedero("MONEDERO-CANCELAR-PAGO-DOCUMENTO", "<Tabla>VENTA</Tabla><Documento>2</Documento>"))
        Assert.Equal("100.5", Saldo("M001"))
        PruebasDocumentos.Rechazado(Monedero("MONEDERO-CANCELAR-PAGO-DOCUMENTO", "<Tabla>VENTA</Tabla><Documento>2</Documento>"), "NO HAY PAGOS DEL DOCUMENTO")
        ' The movement of document 1 is cancelled by its Id rather than by document, bringing the
        ' balance back to 0.
        Dim Id As String = Servicio.Valor("SELECT Mm_Id FROM Monedero_Movimiento WHERE Mm_Documento = '1'")
        PruebasDocumentos.Aceptado(Monedero("MONEDERO-CANCELAR-PAGO", "<Monedero>M001</Monedero><Id>" & Id & "</Id>"))
        Assert.Equal("0", Saldo("M001"))

        ' Assigning requires an existing client, so an unknown one leaves the wallet's earlier
        ' assignment in place.
        PruebasDocumentos.Aceptado(Monedero("MONEDERO-ASIGNAR-CLIENTE", "<Monedero>M002</Monedero><Cliente>C001</Cliente>"))
        Assert.Equal("C001", Servicio.Valor("SELECT Cl_Cve_Cliente FROM Monedero WHERE Mn_Cve_Monedero = 'M002'"))
        PruebasDocumentos.Rechazado(Monedero("MONEDERO-ASIGNAR-CLIENTE", "<Monedero>M002</Monedero><Cliente>NADIE</Cliente>"), "EL CLIENTE: NADIE, NO EXISTE")
    End Sub

    <Fact>
    Public Sub Monedero_vacio_se_rechaza_con_601()
        Dim r = Monedero("MONEDERO-SALDO", "<Monedero></Monedero>")
        PruebasDocumentos.Rechazado(r, "DEBE ESPECIFICAR EL MONEDERO")
        Assert.Equal("601", r.SelectSingleNode("/Respuesta/Mensaje/@Numero").Value)
    End Sub

    <Fact>
    Public Sub Consecutivos_sucesivos_y_catalogo_vacio_rechazado()
        ' Calls a method with a raw Documento and returns only the message text.
        Dim Pide = Function(Metodo As String, Doc As String) PruebasDocumentos.Mensaje(Servicio.Llamar(Metodo, "DOCUMENTO", Doc))
        Dim a = "<Documento Usuario='WEB' Password='Web.2024' "
        ' Each call hands out the next value. The pair expects REMISION to start at 1 here.
        Assert.Equal({"1", "2"}, {Pide("ObtieneConsecutivo", a & "Catalogo='REMISION'/>"), Pide("ObtieneConsecutivo", a & "Catalogo='REMISION'/>")})
        ' Automatic client keys come back padded to four digits.
        Assert.Equal({"0001", "0002"}, {Pide("GetAutoClave", a & "Catalogo='Cliente' Clave='Cl_Cve_Cliente'/>"), Pide("GetAutoClave", a & "Catalogo='Cliente' Clave='Cl_Cve_Cliente'/>")})
        ' GetFolioCatalogo reads catalog and key from child elements instead of attributes.
        Dim Folio = a & "><Catalogo>Sucursal</Catalogo><Clave>Sc_Cve_Sucursal</Clave></Documento>"
        Assert.Equal({"03", "04"}, {Pide("GetFolioCatalogo", Folio), Pide("GetFolioCatalogo", Folio)})
        ' An empty catalog name is rejected with number 604. That number is checked after the
        ' wrong-password call, which doesn't affect the stored reply.
        Dim r = Servicio.Llamar("ObtieneConsecutivo", "DOCUMENTO", a & "Catalogo=''/>")
        PruebasDocumentos.Rechazado(r, "DEBE ENVIAR EL NOMBRE DEL CATALOGO")
        PruebasDocumentos.Rechazado(Servicio.Llamar("ObtieneConsecutivo", "DOCUMENTO", "<Documento Usuario='WEB' Password='Otra.2024' Catalogo='REMISION'/>"), "LA CONTRASEÑA DEL OPERADOR ES INCORRECTA")
        Assert.Equal("604", r.SelectSingleNode("/Respuesta/Mensaje/@Numero").Value)
    End Sub

    <Fact>
    Public Sub DatosCrm_da_los_seguimientos_de_hoy_del_vendedor()
        ' Credentials are those of vendor V01, not an operator, and the rejection message says so.
        Dim Crm = Function(Password As String) Servicio.Llamar("DatosCrm", "DOCUMENTO", "<Documento Usuario='V01' Password='" & Password & "' Tipo='GET'/>")
        Dim r = Crm("Crm.2024")
        PruebasDocumentos.Aceptado(r)
        Assert.Contains("Folio='OP1'", PruebasDocumentos.Mensaje(r))
        Assert.Contains("SgComentario='LLAMAR AL CLIENTE'", PruebasDocumentos.Mensaje(r))
        ' A follow-up without a date is listed alongside today's.
        Assert.Contains("SgComentario='SIN FECHA'", PruebasDocumentos.Mensaje(r))
        PruebasDocumentos.Rechazado(Crm("Otra.2024"), "LA CONTRASEÑA DEL VENDEDOR ES INCORRECTA")
    End Sub

    <Fact>
    Public Sub GetImpresoras_lista_las_del_servidor_e_ImprimirFormato_marca_la_factura()
        ' The endpoint is posted with an empty form. The inner text of the returned wrapper holds
        ' the printer list as escaped XML, hence the text match.
        Using wc As New Net.WebClient
            Dim Envoltura As New XmlDocument
            Envoltura.LoadXml(Text.Encoding.UTF8.GetString(wc.UploadValues(Environment.GetEnvironmentVariable("SELRERIO_URL") & "/Documento.asmx/GetImpresoras", New Specialized.NameValueCollection)))
            'LA IMPRESORA VIRTUAL DE CUPS QUE CREA tests/run.sh
            Assert.Contains("<Print>Virtual</Print>", Envoltura.DocumentElement.InnerText)
        End Using
        ' Issues an invoice of series A. The fixed folio A000000001 below assumes it is the first
        ' of that series in this database.
        Servicio.Llamar("RecibeDocumento", "DOCUMENTO", Servicio.Documento("FACTURA", "<Encabezado><Serie>A</Serie><Cliente>C001</Cliente></Encabezado><Detalle><Linea><Producto>P001</Producto><Cantidad>1</Cantidad><Precio>10</Precio></Linea></Detalle>"))
        ' ImprimirFormato takes name/value arguments rather than a Documento.
        Dim Imprimir = Function(Password As String, Empresa As String) Servicio.Llamar("ImprimirFormato", "Usuario", "WEB", "Password", Password, "Empresa", Empresa, "Formato", "FACTURA", "Parametros", "A000000001", "Impresora", "Virtual", "Laser", "SI")
        PruebasDocumentos.Rechazado(Imprimir("Otra.2024", Servicio.Empresa), "LA CONTRASEÑA DEL OPERADOR ES INCORRECTA")
        ' A rejected call leaves the printer empty and Fc_Impreso at NO.
        Assert.Equal("|NO", String.Join("|", Servicio.Consultar("SELECT Fc_Impresora, Fc_Impreso FROM Factura_Encabezado WHERE Fc_Folio = 'A000000001'")(0)))
        'UNA BASE SIN FACTURAS: EL ERROR DE LA BASE SE RECHAZA
        PruebasDocumentos.Rechazado(Imprimir("Web.2024", "Seguridad"), "Factura_Encabezado")
        ' Success records the printer on the invoice, but Fc_Impreso stays NO.
        Dim r = Imprimir("Web.2024", Servicio.Empresa)
        Assert.Equal("EL DOCUMENTO A000000001, SE ENVIO CORRECTAMENTE", PruebasDocumentos.Mensaje(r))
        Assert.Equal("Virtual|NO", String.Join("|", Servicio.Consultar("SELECT Fc_Impresora, Fc_Impreso FROM Factura_Encabezado WHERE Fc_Folio = 'A000000001'")(0)))
    End Sub

    <Fact>
    Public Sub GetFormato_pide_formato_y_parametros()
        Dim Formato = Function(F As String, P As String) Servicio.Llamar("GetFormato", "DOCUMENTO", "<Documento Usuario='WEB' Password='Web.2024' Formato='" & F & "' Parametros='" & P & "'/>")
        ' A missing format gives 606 and missing parameters give 607.
        Assert.Equal("606", Formato("", "A000000001").SelectSingleNode("/Respuesta/Mensaje/@Numero").Value)
        Assert.Equal("607", Formato("FACTURA", "").SelectSingleNode("/Respuesta/Mensaje/@Numero").Value)
        'CON AMBOS CONTESTA EL COMPROBANTE DE LA SESION, VACIO
        Assert.Null(Formato("FACTURA", "A000000001").DocumentElement)
    End Sub

End Class
