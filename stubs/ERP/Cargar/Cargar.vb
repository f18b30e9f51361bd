' Parte de los stand-ins del ERP: crea la base de datos si no existe y corre en ella scripts de SQL con lotes
' separados por GO (stubs/ERP/seguridad.sql, stubs/ERP/empresa.sql o datos), como lo haría sqlcmd.
' Uso: mono Cargar.exe SERVIDOR USUARIO PASSWORD BASE ARCHIVO.sql [ARCHIVO.sql ...]
'      p. ej. mono Cargar.exe 127.0.0.1,1433 sa Prueba.2024 Seguridad stubs/ERP/seguridad.sql
Module Cargar

    Function Main(Args() As String) As Integer
        If Args.Length < 5 Then
            Console.Error.WriteLine("uso: Cargar.exe SERVIDOR USUARIO PASSWORD BASE ARCHIVO.sql [ARCHIVO.sql ...]")
            Return 2
        End If
        Using cn As New SqlConnection("Server=" & Args(0) & ";User ID=" & Args(1) & ";Password=" & Args(2) & ";Pooling=false")
            cn.Open()
            Using cmd As New SqlCommand("SELECT NULL FROM sys.databases WHERE name = @name", cn)
                cmd.Parameters.AddWithValue("@name", Args(3))
                If cmd.ExecuteScalar() Is Nothing Then Ejecutar(cn, "CREATE DATABASE [" & Args(3) & "]")
            End Using
            Ejecutar(cn, "USE [" & Args(3) & "]")
            For i As Integer = 4 To Args.Length - 1
                For Each Lote As String In Text.RegularExpressions.Regex.Split(File.ReadAllText(Args(i)), "^GO\s*$", Text.RegularExpressions.RegexOptions.Multiline)
                    If Lote.Trim <> "" Then Ejecutar(cn, Lote)
                Next
                Console.WriteLine(Args(3) & ": " & Args(i) & " cargado")
            Next
        End Using
        Return 0
    End Function

    Private Sub Ejecutar(cn As SqlConnection, Sql As String)
        Using cmd As New SqlCommand(Sql, cn)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

End Module
