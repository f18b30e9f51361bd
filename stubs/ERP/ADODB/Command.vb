' Stand-in del Command de ADODB: ejecuta su CommandText en ActiveConnection; cada marca ? (fuera de una cadena
' entre comillas) toma, en orden, un valor del arreglo Parameters de Execute, como parámetro de SqlClient.
' Sólo los miembros que llama el código: ActiveConnection, CommandText y Execute.
Public Class Command

    Public Property ActiveConnection As Connection
    Public Property CommandText As String

    Public Function Execute(Optional ByRef RecordsAffected As Object = Nothing, Optional ByRef Parameters As Object = Nothing) As Recordset
        Dim Texto As New System.Text.StringBuilder
        Dim n As Integer = 0
        Dim Cadena As Boolean = False
        For Each c As Char In CommandText
            If c = "'"c Then Cadena = Not Cadena
            If c = "?"c AndAlso Not Cadena Then
                Texto.Append("@p" & n)
                n += 1
            Else
                Texto.Append(c)
            End If
        Next
        Dim oRs As New Recordset
        oRs.Abrir(ActiveConnection.Comando(Texto.ToString(), If(DirectCast(Parameters, Object()), New Object() {})))
        Return oRs
    End Function

End Class
