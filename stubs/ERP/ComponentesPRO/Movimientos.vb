' Stand-in del componente movPRO del ERP: movimientos de inventario por serie (Movimiento / Movimiento_Detalle).
' Una ENTRADA da de alta la pieza en el almacén (Producto_Serie) y suma su existencia; una SALIDA la da de baja
' y la resta. Rechaza un tipo desconocido, un producto que no existe, una serie que ya está dada de alta (entrada)
' o que no está en el almacén (salida).
Namespace movPRO

    Public Class Movimiento

        Public Property [Error] As String = ""

        Public Function Agregar_Encabezado(Folio As String, Tipo As String, Sucursal As String, Almacen As String, Fecha As String) As Boolean
            Try
                If Tipo <> "ENTRADA" And Tipo <> "SALIDA" Then
                    [Error] = "EL TIPO DE MOVIMIENTO SOLO PUEDE SER ENTRADA O SALIDA: " & Tipo
                    Return False
                End If
                Ejecutar("INSERT INTO Movimiento (Mv_Folio, Mv_Tipo, Sc_Cve_Sucursal, Al_Cve_Almacen, Mv_Fecha, Es_Cve_Estado, Oper_Alta, Fecha_Alta) " &
                         "VALUES (@p0, @p1, @p2, @p3, @p4, 'AC', @p5, GETDATE())", Folio, Tipo, Sucursal, Almacen, Fecha, Operador())
                Return True
            Catch ex As Exception
                [Error] = ex.Message
                Return False
            End Try
        End Function

        Public Function Agregar_Serie(Folio As String, Producto As String, Serie As String) As Boolean
            Try
                If Not Existe("Producto", "Pr_Cve_Producto", Producto) Then
                    [Error] = "EL PRODUCTO: " & Producto & ", NO EXISTE"
                    Return False
                End If
                Dim M() As Object = Leer("SELECT Mv_Tipo, Sc_Cve_Sucursal, Al_Cve_Almacen FROM Movimiento WHERE Mv_Folio = @p0", Folio)
                If M(0).ToString = "ENTRADA" Then
                    If Leer("SELECT NULL FROM Producto_Serie WHERE Pr_Cve_Producto = @p0 AND Ps_Serie = @p1 AND Es_Cve_Estado = 'AC'", Producto, Serie) IsNot Nothing Then
                        [Error] = "LA SERIE: " & Serie & " DEL PRODUCTO: " & Producto & ", YA EXISTE"
                        Return False
                    End If
                    Ejecutar("INSERT INTO Producto_Serie (Pr_Cve_Producto, Ps_Serie, Sc_Cve_Sucursal, Al_Cve_Almacen, Es_Cve_Estado) VALUES (@p0, @p1, @p2, @p3, 'AC')", Producto, Serie, M(1), M(2))
                    Existencia(Producto, M(1).ToString, M(2).ToString, 1)
                Else
                    If Ejecutar("UPDATE Producto_Serie SET Es_Cve_Estado = 'BA' WHERE Pr_Cve_Producto = @p0 AND Ps_Serie = @p1 AND Sc_Cve_Sucursal = @p2 AND Al_Cve_Almacen = @p3 AND Es_Cve_Estado = 'AC'", Producto, Serie, M(1), M(2)) = 0 Then
                        [Error] = "LA SERIE: " & Serie & " DEL PRODUCTO: " & Producto & ", NO ESTA EN EL ALMACEN"
                        Return False
                    End If
                    Existencia(Producto, M(1).ToString, M(2).ToString, -1)
                End If
                Ejecutar("INSERT INTO Movimiento_Detalle (Mv_Folio, Pr_Cve_Producto, Md_Serie) VALUES (@p0, @p1, @p2)", Folio, Producto, Serie)
                Return True
            Catch ex As Exception
                [Error] = ex.Message
                Return False
            End Try
        End Function

    End Class

End Namespace
