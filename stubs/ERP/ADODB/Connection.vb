' Stand-in del componente ADODB (ActiveX Data Objects) que usan los componentes del ERP y los servicios web.
' Sólo los miembros que llama el código: Open, State, Execute, BeginTrans, CommitTrans, RollbackTrans y Close.
' Command (Command.vb) ejecuta en ella SQL con marcas ? y sus valores como parámetros.
' Trabaja sobre System.Data.SqlClient; Open recibe una cadena de conexión de SqlClient.
Public Class Connection

    Private _Conexion As SqlConnection
    Private _Transaccion As SqlTransaction

    ''' <summary>1 (abierta) o 0 (cerrada), como adStateOpen / adStateClosed.</summary>
    Public ReadOnly Property State As Integer
        Get
            If _Conexion IsNot Nothing AndAlso _Conexion.State = ConnectionState.Open Then Return 1
            Return 0
        End Get
    End Property

    Public Sub Open(ConnectionString As String)
        _Conexion = New SqlConnection(ConnectionString)
        _Conexion.Open()
    End Sub

    ''' <summary>Ejecuta el lote y devuelve su primer conjunto de filas (cerrado si no devuelve filas).</summary>
    Public Function Execute(CommandText As String) As Recordset
        Dim oRs As New Recordset
        oRs.Open(CommandText, Me)
        Return oRs
    End Function

    Public Sub BeginTrans()
        _Transaccion = _Conexion.BeginTransaction()
    End Sub

    Public Sub CommitTrans()
        _Transaccion.Commit()
        _Transaccion = Nothing
    End Sub

    Public Sub RollbackTrans()
        _Transaccion.Rollback()
        _Transaccion = Nothing
    End Sub

    Public Sub Close()
        _Transaccion = Nothing
        _Conexion.Close()
    End Sub

    ''' <summary>Comando en esta conexión y su transacción abierta; los valores van como @p0, @p1, ...</summary>
    Friend Function Comando(CommandText As String, ParamArray Valores() As Object) As SqlCommand
        Dim cmd As New SqlCommand(CommandText, _Conexion, _Transaccion)
        For i As Integer = 0 To Valores.Length - 1
            cmd.Parameters.AddWithValue("@p" & i, If(Valores(i), DBNull.Value))
        Next
        Return cmd
    End Function

End Class
