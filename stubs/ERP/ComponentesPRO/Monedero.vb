' Stand-in del componente formapagoPRO del ERP (clase monedero): saldo y movimientos de los monederos
' electrónicos (Monedero, Monedero_Movimiento), cancelación de pagos y asignación del cliente.
' El saldo es la suma de los ingresos menos los egresos vigentes. Error y NumeroError dicen por qué se rechazó.
Namespace formapagoPRO

    Public Enum eTipo
        tIngreso = 0
        tEgreso = 1
    End Enum

    Public Class monedero

        Public Property [Error] As String = ""
        Public Property NumeroError As Long

        Public Function Get_Saldo_Monedero_WS(Monedero As String) As Decimal
            Return Suma(Monedero, eTipo.tIngreso) - Suma(Monedero, eTipo.tEgreso)
        End Function

        Public Function Aplicar_Pago_WS(Monedero As String, Tabla As String, Documento As String, Fecha As Date, Referencia As String, Importe As Double, Tipo As eTipo, Comentario As String) As Boolean
            Try
                If Not Activo(Monedero) Then Return False
                If Tipo = eTipo.tEgreso AndAlso Get_Saldo_Monedero_WS(Monedero) < CDec(Importe) Then Return Rechazo(629, "SALDO INSUFICIENTE EN EL MONEDERO: " & Monedero)
                Ejecutar("INSERT INTO Monedero_Movimiento (Mn_Cve_Monedero, Mm_Tabla, Mm_Documento, Mm_Fecha, Mm_Referencia, Mm_Importe, Mm_Tipo, Mm_Comentario, Es_Cve_Estado, Oper_Alta, Fecha_Alta) " &
                         "VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, 'AC', @p8, GETDATE())",
                         Monedero, Tabla, Documento, Format(Fecha, "yyyy-MM-dd HH:mm:ss"), Referencia, CDec(Importe), CInt(Tipo), Comentario, Operador())
                Return True
            Catch ex As Exception
                Return Rechazo(1, ex.Message)
            End Try
        End Function

        Public Function Cancelar_Pago_Documento_WS(Tabla As String, Documento As String) As Boolean
            Try
                If Ejecutar("UPDATE Monedero_Movimiento SET Es_Cve_Estado = 'CA' WHERE Mm_Tabla = @p0 AND Mm_Documento = @p1 AND Es_Cve_Estado = 'AC'", Tabla, Documento) = 0 Then
                    Return Rechazo(630, "NO HAY PAGOS DEL DOCUMENTO: " & Tabla & " " & Documento)
                End If
                Return True
            Catch ex As Exception
                Return Rechazo(1, ex.Message)
            End Try
        End Function

        Public Function Cancelar_Pago_WS(Monedero As String, Id As String) As Boolean
            Try
                If Ejecutar("UPDATE Monedero_Movimiento SET Es_Cve_Estado = 'CA' WHERE Mn_Cve_Monedero = @p0 AND Mm_Id = @p1 AND Es_Cve_Estado = 'AC'", Monedero, CLng(Val(Id))) = 0 Then
                    Return Rechazo(630, "NO EXISTE EL MOVIMIENTO: " & Id & " DEL MONEDERO: " & Monedero)
                End If
                Return True
            Catch ex As Exception
                Return Rechazo(1, ex.Message)
            End Try
        End Function

        Public Function AsignarCliente_WS(Monedero As String, Cliente As String) As Boolean
            Try
                If Not Activo(Monedero) Then Return False
                If Not Existe("Cliente", "Cl_Cve_Cliente", Cliente) Then Return Rechazo(631, "EL CLIENTE: " & Cliente & ", NO EXISTE")
                Ejecutar("UPDATE Monedero SET Cl_Cve_Cliente = @p0 WHERE Mn_Cve_Monedero = @p1", Cliente, Monedero)
                Return True
            Catch ex As Exception
                Return Rechazo(1, ex.Message)
            End Try
        End Function

        Private Function Suma(Monedero As String, Tipo As eTipo) As Decimal
            Return CDec(Leer("SELECT ISNULL(SUM(Mm_Importe), 0) FROM Monedero_Movimiento WHERE Mn_Cve_Monedero = @p0 AND Mm_Tipo = @p1 AND Es_Cve_Estado = 'AC'", Monedero, CInt(Tipo))(0))
        End Function

        Private Function Activo(Monedero As String) As Boolean
            If Leer("SELECT NULL FROM Monedero WHERE Mn_Cve_Monedero = @p0 AND Es_Cve_Estado = 'AC'", Monedero) Is Nothing Then Return Rechazo(628, "EL MONEDERO: " & Monedero & ", NO EXISTE")
            Return True
        End Function

        Private Function Rechazo(Numero As Long, Mensaje As String) As Boolean
            NumeroError = Numero
            [Error] = Mensaje
            Return False
        End Function

    End Class

End Namespace
