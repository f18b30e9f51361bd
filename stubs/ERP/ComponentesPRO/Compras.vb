' Stand-in del componente comprasPRO del ERP: registra órdenes de compra (Orden_Compra / Orden_Compra_Detalle)
' en estado PXA (por autorizar). Rechaza un producto que no existe.
Namespace comprasPRO

    Public Class OrdenCompra

        Public Property [Error] As String = ""

        Public Function Agregar_Encabezado(Folio As String, Proveedor As String, Comentario As String, Fecha As String) As Boolean
            Try
                Ejecutar("INSERT INTO Orden_Compra (Oc_Folio, Pv_Cve_Proveedor, Oc_Fecha, Oc_Comentario, Oc_Total, Es_Cve_Estado, Oper_Alta, Fecha_Alta) " &
                         "VALUES (@p0, @p1, @p2, @p3, 0, 'PXA', @p4, GETDATE())", Folio, Proveedor, Fecha, Comentario, Operador())
                Return True
            Catch ex As Exception
                [Error] = ex.Message
                Return False
            End Try
        End Function

        Public Function Agregar_Detalle(Folio As String, Producto As String, Cantidad As Double, Costo As Double) As Boolean
            [Error] = Agregar_Linea("INSERT INTO Orden_Compra_Detalle (Oc_Folio, Pr_Cve_Producto, Od_Cantidad, Od_Costo, Od_Importe) VALUES (@p0, @p1, @p2, @p3, @p4)",
                                    "UPDATE Orden_Compra SET Oc_Total = Oc_Total + @p0 WHERE Oc_Folio = @p1", Folio, Producto, Cantidad, Costo)
            Return [Error] = ""
        End Function

    End Class

End Namespace
