' Stand-in de Fields / Field de ADODB: los campos del registro actual de un Recordset, por nombre
' (sin distinguir mayúsculas) o por posición.
Public Class Fields

    Private ReadOnly _Campos As New List(Of Field)

    Friend Sub New(Rs As Recordset, Nombres As List(Of String))
        For i As Integer = 0 To Nombres.Count - 1
            _Campos.Add(New Field(Rs, i, Nombres(i)))
        Next
    End Sub

    Public ReadOnly Property Count As Integer
        Get
            Return _Campos.Count
        End Get
    End Property

    ''' <summary>
    ''' A name that is not in the collection throws IndexOutOfRangeException in this stub, whereas
    ''' ADO raises its item-not-found COM error (3265).
    ''' </summary>
    Default Public ReadOnly Property Item(Index As Object) As Field
        Get
            If TypeOf Index Is String Then
                For Each f As Field In _Campos
                    If String.Equals(f.Name, CStr(Index), StringComparison.OrdinalIgnoreCase) Then Return f
                Next
                Throw New IndexOutOfRangeException("No se encontró el elemento " & CStr(Index) & " en la colección.")
            End If
            Return _Campos(CInt(Index))
        End Get
    End Property

End Class

Public Class Field

    Private ReadOnly _Rs As Recordset
    Private ReadOnly _Indice As Integer

    Friend Sub New(Rs As Recordset, Indice As Integer, Nombre As String)
        _Rs = Rs
        _Indice = Indice
        Name = Nombre
    End Sub

    Public ReadOnly Property Name As String

    Public ReadOnly Property Value As Object
        Get
            Return _Rs.Valor(_Indice)
        End Get
    End Property

End Class
