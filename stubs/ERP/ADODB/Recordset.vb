' Stand-in del Recordset de ADODB: lee todas las filas del primer conjunto de resultados (cursor estático
' de sólo lectura) y las recorre con EOF / MoveNext. Los valores llegan como los da SQL Server; NULL como DBNull.
Public Class Recordset

    Private _Fields As Fields
    Private _Filas As List(Of Object())
    Private _Posicion As Integer
    Private Const Cerrado As String = "No se permite la operación si el objeto está cerrado."

    ''' <summary>
    ''' CursorType and LockType are ignored in this stub, so every open is a static read-only
    ''' snapshot; ADO honors the cursor and lock asked for.
    ''' </summary>
    Public Sub Open(Source As String, ActiveConnection As Connection, Optional CursorType As CursorTypeEnum = CursorTypeEnum.adOpenStatic, Optional LockType As LockTypeEnum = LockTypeEnum.adLockReadOnly)
        Abrir(ActiveConnection.Comando(Source))
    End Sub

    ''' <summary>Lee las filas del primer conjunto de resultados del comando (Open y Command.Execute).</summary>
    Friend Sub Abrir(Comando As SqlCommand)
        ' Opening a recordset that is already open silently discards its rows here, whereas ADO
        ' raises an error when the object is already open.
        _Fields = Nothing
        _Filas = Nothing
        _Posicion = 0
        Using cmd As SqlCommand = Comando, rd As SqlDataReader = cmd.ExecuteReader()
            If rd.FieldCount = 0 Then Return
            Dim Nombres As New List(Of String)
            For i As Integer = 0 To rd.FieldCount - 1
                Nombres.Add(rd.GetName(i))
            Next
            _Filas = New List(Of Object())
            While rd.Read()
                Dim Valores(rd.FieldCount - 1) As Object
                rd.GetValues(Valores)
                _Filas.Add(Valores)
            End While
            _Fields = New Fields(Me, Nombres)
        End Using
    End Sub

    Public ReadOnly Property EOF As Boolean
        Get
            Return _Posicion >= Filas.Count
        End Get
    End Property

    Public ReadOnly Property Fields As Fields
        Get
            If _Filas Is Nothing Then Throw New InvalidOperationException(Cerrado)
            Return _Fields
        End Get
    End Property

    Public Sub MoveNext()
        If EOF Then Throw New InvalidOperationException("BOF o EOF es True: no hay un registro actual.")
        _Posicion += 1
    End Sub

    Public Sub Close()
        If _Filas Is Nothing Then Throw New InvalidOperationException(Cerrado)
        _Fields = Nothing
        _Filas = Nothing
    End Sub

    Private ReadOnly Property Filas As List(Of Object())
        Get
            If _Filas Is Nothing Then Throw New InvalidOperationException(Cerrado)
            Return _Filas
        End Get
    End Property

    Friend Function Valor(Indice As Integer) As Object
        If EOF Then Throw New InvalidOperationException("BOF o EOF es True: no hay un registro actual.")
        Return _Filas(_Posicion)(Indice)
    End Function

End Class

Public Enum CursorTypeEnum
    adOpenStatic = 3
End Enum

Public Enum LockTypeEnum
    adLockReadOnly = 1
End Enum
