' Stand-in del componente ventasPRO del ERP: registra facturas (Factura_Encabezado / Factura_Detalle) con su
' comprobante, y ventas de mostrador (Venta / Venta_Detalle). Rechaza un cliente o un producto que no existe.
' La firma digital es un servicio externo: Timbrar arma un comprobante simple con los datos de la factura.
Namespace ventasPRO

    Public Class Factura

        Public Property [Error] As String = ""

        Public Function Agregar_Encabezado(Folio As String, Serie As String, Cliente As String, Fecha As String) As Boolean
            [Error] = Insertar_Encabezado(Cliente, "INSERT INTO Factura_Encabezado (Fc_Folio, Fs_Cve_Factura_Serie, Cl_Cve_Cliente, Fc_Fecha, Fc_Total, Fc_Impreso, Fc_Impresora, Fc_Comprobante, Es_Cve_Estado, Oper_Alta, Fecha_Alta) " &
                                                   "VALUES (@p0, @p1, @p2, @p3, 0, 'NO', '', '', 'AC', @p4, GETDATE())",
                                                   Folio, Serie, Cliente, Fecha, Operador())
            Return [Error] = ""
        End Function

        Public Function Agregar_Detalle(Folio As String, Producto As String, Cantidad As Double, Precio As Double) As Boolean
            [Error] = Agregar_Linea("INSERT INTO Factura_Detalle (Fc_Folio, Pr_Cve_Producto, Fd_Cantidad, Fd_Precio, Fd_Importe) VALUES (@p0, @p1, @p2, @p3, @p4)",
                                    "UPDATE Factura_Encabezado SET Fc_Total = Fc_Total + @p0 WHERE Fc_Folio = @p1", Folio, Producto, Cantidad, Precio)
            Return [Error] = ""
        End Function

        ''' <summary>Comprobante de la factura (lo guarda en Fc_Comprobante); "" con Error si no se pudo.</summary>
        Public Function Timbrar(Folio As String) As String
            Try
                Dim Fila() As Object = Leer("SELECT Cl_Cve_Cliente, Fc_Fecha, Fc_Total FROM Factura_Encabezado WHERE Fc_Folio = @p0", Folio)
                If Fila Is Nothing Then
                    [Error] = "LA FACTURA: " & Folio & ", NO EXISTE"
                    Return ""
                End If
                Dim Xml As New Xml.XmlDocument
                Dim Nodo As Xml.XmlElement = Xml.CreateElement("Comprobante")
                Nodo.SetAttribute("Folio", Folio)
                Nodo.SetAttribute("Receptor", Fila(0).ToString)
                Nodo.SetAttribute("Fecha", Format(CDate(Fila(1)), "yyyy-MM-ddTHH:mm:ss"))
                Nodo.SetAttribute("Total", CDbl(Fila(2)).ToString(Globalization.CultureInfo.InvariantCulture))
                Nodo.SetAttribute("UUID", Guid.NewGuid.ToString.ToUpper)
                Xml.AppendChild(Nodo)
                Ejecutar("UPDATE Factura_Encabezado SET Fc_Comprobante = @p0 WHERE Fc_Folio = @p1", Xml.OuterXml, Folio)
                Return Xml.OuterXml
            Catch ex As Exception
                [Error] = ex.Message
                Return ""
            End Try
        End Function

    End Class

    Public Class Venta

        Public Property [Error] As String = ""

        Public Function Agregar_Encabezado(Folio As String, Sucursal As String, Cliente As String, Fecha As String) As Boolean
            [Error] = Insertar_Encabezado(Cliente, "INSERT INTO Venta (Vt_Folio, Sc_Cve_Sucursal, Cl_Cve_Cliente, Vt_Fecha, Vt_Total, Es_Cve_Estado, Oper_Alta, Fecha_Alta) " &
                                                   "VALUES (@p0, @p1, @p2, @p3, 0, 'AC', @p4, GETDATE())",
                                                   Folio, Sucursal, Cliente, Fecha, Operador())
            Return [Error] = ""
        End Function

        Public Function Agregar_Detalle(Folio As String, Producto As String, Cantidad As Double, Precio As Double) As Boolean
            [Error] = Agregar_Linea("INSERT INTO Venta_Detalle (Vt_Folio, Pr_Cve_Producto, Vd_Cantidad, Vd_Precio, Vd_Importe) VALUES (@p0, @p1, @p2, @p3, @p4)",
                                    "UPDATE Venta SET Vt_Total = Vt_Total + @p0 WHERE Vt_Folio = @p1", Folio, Producto, Cantidad, Precio)
            Return [Error] = ""
        End Function

    End Class

End Namespace
