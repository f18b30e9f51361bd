' Stand-in del componente FARUTIL del ERP (clase Crypto): Encrypt es el mismo cifrado de ida y vuelta que
' variablesPRO.Variables.Encrypt, para que una contraseña guardada sirva a los dos servicios.
Namespace FARUTIL

    Public Class Crypto

        Public Function Encrypt(Texto As String) As String
            Return New variablesPRO.Variables().Encrypt(Texto)
        End Function

    End Class

End Namespace
