' Parte de los stand-ins de los componentes del ERP: consulta y numeración de documentos sobre la conexión
' de la sesión actual (variablesPRO.Variables), dentro de su transacción si hay una abierta.
Friend Module Folios

    Friend Function Conexion() As ADODB.Connection
        If variablesPRO.Variables.Actual Is Nothing Then Throw New InvalidOperationException("NO HAY UNA CONEXION ABIERTA (variablesPRO)")
        Return variablesPRO.Variables.Actual.Conexion
    End Function

    ''' <summary>Primer registro de la consulta como arreglo de valores, o Nothing si no hay.</summary>
    Friend Function Leer(Sql As String, ParamArray Valores() As Object) As Object()
        Using cmd As SqlCommand = Conexion.Comando(Sql, Valores), rd As SqlDataReader = cmd.ExecuteReader()
            If Not rd.Read() Then Return Nothing
            Dim Fila(rd.FieldCount - 1) As Object
            rd.GetValues(Fila)
            Return Fila
        End Using
    End Function

    Friend Function Ejecutar(Sql As String, ParamArray Valores() As Object) As Integer
        Using cmd As SqlCommand = Conexion.Comando(Sql, Valores)
            Return cmd.ExecuteNonQuery()
        End Using
    End Function

    ''' <summary>Siguiente folio de la tabla en la tabla Folio (la crea con 1 si no está).</summary>
    Friend Function Siguiente_Folio(Tabla As String) As String
        If Ejecutar("UPDATE Folio SET Fl_Folio = Fl_Folio + 1 WHERE Fl_Tabla = @p0", Tabla) = 0 Then
            Ejecutar("INSERT INTO Folio (Fl_Tabla, Fl_Folio) VALUES (@p0, 1)", Tabla)
        End If
        Return CDec(Leer("SELECT Fl_Folio FROM Folio WHERE Fl_Tabla = @p0", Tabla)(0)).ToString("0")
    End Function

End Module
