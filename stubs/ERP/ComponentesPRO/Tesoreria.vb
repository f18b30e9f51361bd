' Stand-in del componente tesoreriaPRO del ERP (clase Tesoreria, creada con CreateObject).
' Al autorizar un cheque o transferencia: registra su movimiento bancario (Movimiento_Bancario, ligado al cheque
' por Mb_Folio), lo aplica con su fecha y si es en firme, y finaliza la solicitud de cheque que lo generó
' (Solicitud_Cheque). Trabaja en la conexión y la transacción de la sesión; devuelve False con Error cuando
' el cheque no existe.
Namespace tesoreriaPRO

    Public Class Tesoreria

        Public Property [Error] As String = ""

        Public Function Registra_Movimiento_Bancario_Cheque(Folio As String) As Boolean
            Try
                Dim Cheque() As Object = Leer("SELECT Ch_Importe FROM Cheque WHERE Ch_Folio = @p0", Folio)
                If Cheque Is Nothing Then Return NoExiste(Folio)
                Dim Mb_Folio As String = Siguiente_Folio("MOVIMIENTO_BANCARIO")
                Ejecutar("INSERT INTO Movimiento_Bancario (Mb_Folio, Ch_Folio, Mb_Importe, Mb_Firme) VALUES (@p0, @p1, @p2, 'NO')", Mb_Folio, Folio, Cheque(0))
                Ejecutar("UPDATE Cheque SET Mb_Folio = @p0 WHERE Ch_Folio = @p1", Mb_Folio, Folio)
                Return True
            Catch ex As Exception
                [Error] = ex.Message
                Return False
            End Try
        End Function

        Public Function Aplicar_Cheque(Folio As String, Fecha As Date, Firme As Boolean) As Boolean
            Try
                Dim Cheque() As Object = Leer("SELECT Mb_Folio FROM Cheque WHERE Ch_Folio = @p0", Folio)
                If Cheque Is Nothing Then Return NoExiste(Folio)
                If Ejecutar("UPDATE Movimiento_Bancario SET Mb_Fecha = @p0, Mb_Firme = @p1 WHERE Mb_Folio = @p2", Fecha, If(Firme, "SI", "NO"), Cheque(0)) = 0 Then
                    [Error] = "EL CHEQUE " & Folio & " NO TIENE MOVIMIENTO BANCARIO"
                    Return False
                End If
                Return True
            Catch ex As Exception
                [Error] = ex.Message
                Return False
            End Try
        End Function

        Public Function Finalizar_Cheque(Folio As String) As Boolean
            Try
                If Leer("SELECT NULL FROM Cheque WHERE Ch_Folio = @p0", Folio) Is Nothing Then Return NoExiste(Folio)
                Ejecutar("UPDATE Solicitud_Cheque SET Es_Cve_Estado = 'FI' WHERE Ch_Folio = @p0", Folio)
                Return True
            Catch ex As Exception
                [Error] = ex.Message
                Return False
            End Try
        End Function

        Private Function NoExiste(Folio As String) As Boolean
            [Error] = "NO EXISTE EL CHEQUE " & Folio
            Return False
        End Function

    End Class

End Namespace
