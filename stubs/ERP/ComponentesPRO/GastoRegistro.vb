' Stand-in del componente gastoregistroPRO del ERP (clase GastoRegistro, creada con CreateObject).
' Aplicar_Factura_Gasto aplica un registro de gasto: si genera cuenta por pagar, da de alta su documento en
' Cuenta_x_Pagar por el importe del gasto. Devuelve False con Error cuando el gasto no existe.
Namespace gastoregistroPRO

    Public Class GastoRegistro

        Public Property [Error] As String = ""

        Public Function Aplicar_Factura_Gasto(Folio As String, Genera_Cxp As Boolean) As Boolean
            Try
                Dim Gasto() As Object = Leer("SELECT Gr_Importe FROM Gasto_Registro WHERE Gr_Folio = @p0", Folio)
                If Gasto Is Nothing Then
                    [Error] = "NO EXISTE EL REGISTRO DE GASTO " & Folio
                    Return False
                End If
                If Genera_Cxp Then
                    Ejecutar("INSERT INTO Cuenta_x_Pagar (Cxp_Folio, Gr_Folio, Cxp_Fecha, Cxp_Importe, Es_Cve_Estado) VALUES (@p0, @p1, GETDATE(), @p2, 'AC')",
                             Siguiente_Folio("CUENTA_X_PAGAR"), Folio, Gasto(0))
                End If
                Return True
            Catch ex As Exception
                [Error] = ex.Message
                Return False
            End Try
        End Function

    End Class

End Namespace
