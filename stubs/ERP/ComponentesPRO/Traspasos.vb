' Stand-in del componente traspasoPRO del ERP: registra traspasos entre sucursales y almacenes
' (Traspaso / Traspaso_Detalle) y mueve la existencia; una línea con serie mueve esa pieza (Producto_Serie).
' Rechaza un producto que no existe y una serie que no está en el almacén de origen.
Namespace traspasoPRO

    Public Class Traspaso

        Public Property [Error] As String = ""

        Public Function Agregar_Encabezado(Folio As String, SucursalOrigen As String, AlmacenOrigen As String, SucursalDestino As String, AlmacenDestino As String, Fecha As String) As Boolean
            Try
                Ejecutar("INSERT INTO Traspaso (Tr_Folio, Sc_Cve_Sucursal_Origen, Al_Cve_Almacen_Origen, Sc_Cve_Sucursal_Destino, Al_Cve_Almacen_Destino, Tr_Fecha, Es_Cve_Estado, Oper_Alta, Fecha_Alta) " &
                         "VALUES (@p0, @p1, @p2, @p3, @p4, @p5, 'AC', @p6, GETDATE())", Folio, SucursalOrigen, AlmacenOrigen, SucursalDestino, AlmacenDestino, Fecha, Operador())
                Return True
            Catch ex As Exception
                [Error] = ex.Message
                Return False
            End Try
        End Function

        Public Function Agregar_Detalle(Folio As String, Producto As String, Cantidad As Double, Serie As String) As Boolean
            Try
                If Not Existe("Producto", "Pr_Cve_Producto", Producto) Then
                    [Error] = "EL PRODUCTO: " & Producto & ", NO EXISTE"
                    Return False
                End If
                Dim T() As Object = Leer("SELECT Sc_Cve_Sucursal_Origen, Al_Cve_Almacen_Origen, Sc_Cve_Sucursal_Destino, Al_Cve_Almacen_Destino FROM Traspaso WHERE Tr_Folio = @p0", Folio)
                If Serie <> "" Then
                    If Ejecutar("UPDATE Producto_Serie SET Sc_Cve_Sucursal = @p0, Al_Cve_Almacen = @p1 WHERE Pr_Cve_Producto = @p2 AND Ps_Serie = @p3 AND Sc_Cve_Sucursal = @p4 AND Al_Cve_Almacen = @p5 AND Es_Cve_Estado = 'AC'",
                                T(2), T(3), Producto, Serie, T(0), T(1)) = 0 Then
                        [Error] = "LA SERIE: " & Serie & " DEL PRODUCTO: " & Producto & ", NO ESTA EN EL ALMACEN DE ORIGEN"
                        Return False
                    End If
                End If
                Ejecutar("INSERT INTO Traspaso_Detalle (Tr_Folio, Pr_Cve_Producto, Td_Cantidad, Td_Serie) VALUES (@p0, @p1, @p2, @p3)", Folio, Producto, Cantidad, Serie)
                Existencia(Producto, T(0).ToString, T(1).ToString, -Cantidad)
                Existencia(Producto, T(2).ToString, T(3).ToString, Cantidad)
                Return True
            Catch ex As Exception
                [Error] = ex.Message
                Return False
            End Try
        End Function

    End Class

End Namespace
