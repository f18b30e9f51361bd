' Stand-in del componente callcenterPedidoPro del ERP: registra los pedidos del call center
' (Call_Center_Pedido / Call_Center_Pedido_Detalle) y cancela sus líneas, o la comanda de la sucursal
' (Call_Center_Pedido_Folio_Sucursal). Rechaza un cliente o un producto que no existe y un pedido que no
' existe o ya está cancelado.
Namespace callcenterPedidoPro

    Public Class CallcenterPedido

        Public Property [Error] As String = ""

        Public Function Agregar_Encabezado(Folio As String, Tabla As String, Documento As String, Sucursal As String, Cliente As String, FormaPago As String, Fecha As String) As Boolean
            [Error] = Insertar_Encabezado(Cliente, "INSERT INTO Call_Center_Pedido (Pd_Folio, Pd_Tabla, Pd_Documento, Sc_Cve_Sucursal, Cl_Cve_Cliente, Fp_Cve_Forma_Pago, Pd_Fecha, Pd_Total, Pd_Motivo_Cancelacion, Es_Cve_Estado, Oper_Alta, Fecha_Alta) " &
                                                   "VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, 0, '', 'AC', @p7, GETDATE())",
                                                   Folio, Tabla, Documento, Sucursal, Cliente, FormaPago, Fecha, Operador())
            Return [Error] = ""
        End Function

        Public Function Agregar_Detalle(Folio As String, Producto As String, Cantidad As Double, Precio As Double) As Boolean
            [Error] = Agregar_Linea("INSERT INTO Call_Center_Pedido_Detalle (Pd_Folio, Pr_Cve_Producto, Pdd_Cantidad, Pdd_Precio, Pdd_Importe, Es_Cve_Estado) VALUES (@p0, @p1, @p2, @p3, @p4, 'AC')",
                                    "UPDATE Call_Center_Pedido SET Pd_Total = Pd_Total + @p0 WHERE Pd_Folio = @p1", Folio, Producto, Cantidad, Precio)
            Return [Error] = ""
        End Function

        Public Function Cancelar_Pedido(Folio As String, Sucursal As String, FormaPago As String) As Boolean
            Try
                If Not Activo(Folio) Then Return False
                Ejecutar("UPDATE Call_Center_Pedido_Detalle SET Es_Cve_Estado = 'CA' WHERE Pd_Folio = @p0", Folio)
                Return True
            Catch ex As Exception
                [Error] = ex.Message
                Return False
            End Try
        End Function

        Public Function Cancelar_Pedido_Comanda(Folio As String, Sucursal As String, FormaPago As String) As Boolean
            If Not Cancelar_Pedido(Folio, Sucursal, FormaPago) Then Return False
            Try
                Ejecutar("UPDATE Call_Center_Pedido_Folio_Sucursal SET Pds_Folio_Comanda = '' WHERE Pd_Folio = @p0", Folio)
                Return True
            Catch ex As Exception
                [Error] = ex.Message
                Return False
            End Try
        End Function

        Private Function Activo(Folio As String) As Boolean
            If Leer("SELECT NULL FROM Call_Center_Pedido WHERE Pd_Folio = @p0 AND Es_Cve_Estado <> 'CA'", Folio) Is Nothing Then
                [Error] = "EL PEDIDO NO EXISTE O YA FUE CANCELADO"
                Return False
            End If
            Return True
        End Function

    End Class

End Namespace
