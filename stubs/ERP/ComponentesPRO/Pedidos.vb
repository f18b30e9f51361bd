' Stand-in del componente pedidosPRO del ERP: registra pedidos (Pedido / Pedido_Detalle, ligados al documento
' de origen por Pd_Tabla y Pd_Documento), los cierra al facturarlos y los cancela. Rechaza un cliente o un
' producto que no existe.
Namespace pedidosPRO

    Public Class Pedido

        Public Property [Error] As String = ""

        Public Function Agregar_Encabezado(Folio As String, Tabla As String, Documento As String, Cliente As String, Fecha As String) As Boolean
            [Error] = Insertar_Encabezado(Cliente, "INSERT INTO Pedido (Pd_Folio, Pd_Tabla, Pd_Documento, Cl_Cve_Cliente, Pd_Fecha, Pd_Total, Es_Cve_Estado, Oper_Alta, Fecha_Alta) " &
                                                   "VALUES (@p0, @p1, @p2, @p3, @p4, 0, 'AC', @p5, GETDATE())",
                                                   Folio, Tabla, Documento, Cliente, Fecha, Operador())
            Return [Error] = ""
        End Function

        Public Function Agregar_Detalle(Folio As String, Producto As String, Cantidad As Double, Precio As Double) As Boolean
            [Error] = Agregar_Linea("INSERT INTO Pedido_Detalle (Pd_Folio, Pr_Cve_Producto, Pdd_Cantidad, Pdd_Precio, Pdd_Importe) VALUES (@p0, @p1, @p2, @p3, @p4)",
                                    "UPDATE Pedido SET Pd_Total = Pd_Total + @p0 WHERE Pd_Folio = @p1", Folio, Producto, Cantidad, Precio)
            Return [Error] = ""
        End Function

        Public Function Cerrar_Pedido(Folio As String) As Boolean
            Return Estado(Folio, "CE")
        End Function

        Public Function Cancelar_Pedido(Folio As String) As Boolean
            Return Estado(Folio, "CA")
        End Function

        Private Function Estado(Folio As String, Es_Cve_Estado As String) As Boolean
            Try
                If Ejecutar("UPDATE Pedido SET Es_Cve_Estado = @p0, Oper_Ult_Modif = @p1, Fecha_Ult_Modif = GETDATE() WHERE Pd_Folio = @p2", Es_Cve_Estado, Operador(), Folio) = 0 Then
                    [Error] = "EL PEDIDO: " & Folio & ", NO EXISTE"
                    Return False
                End If
                Return True
            Catch ex As Exception
                [Error] = ex.Message
                Return False
            End Try
        End Function

    End Class

End Namespace
