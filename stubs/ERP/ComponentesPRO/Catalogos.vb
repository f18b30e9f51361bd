' Stand-in del componente CatalogosPro del ERP: da de alta o actualiza un producto (tProducto) o un cliente
' (tCliente) en su catálogo, con los campos que llena el que llama, en la conexión y la transacción de la sesión.
Namespace CatalogosPro

    Public Class tProducto
        Public Pr_Cve_Producto, Pr_Clave_Corta, Pr_Descripcion, Pr_Barras, Pr_Descripcion_Corta, Pr_Numero_Parte As String
        Public Pr_Unidad_Venta, Pr_Unidad_Compra, Pr_Unidad_Transferencia, Pr_Unidad_Control_1, Pr_Unidad_Control_2, Pr_Unidad_Costo As String
        Public Pr_Tipo_Costeo, Pr_Tipo_Producto, Ct_Cve_Categoria, Dp_Cve_Departamento, Mr_Cve_Marca, Ln_Cve_Linea As String
        Public Fm_Cve_Familia, Sf_Cve_SubFamilia, Cm_Cve_Comprador, Pv_Cve_Proveedor, Es_Cve_Estado As String
        Public Pr_Precio_1, Pr_Precio_2, Pr_Precio_3, Pr_Precio_4, Pr_Precio_5 As Double
    End Class

    Public Class tCliente
        Public Cl_Cve_Cliente, Cl_Descripcion, Cl_RFC, Es_Cve_Estado As String
    End Class

    Public Class Catalogos

        Public Property [Error] As String = ""

        Public Function AddProducto(Prod As tProducto, Nuevo As Boolean) As Boolean
            Return Guardar("Producto", "Pr_Cve_Producto", Prod, Nuevo)
        End Function

        Public Function AddCliente(Cli As tCliente, Nuevo As Boolean) As Boolean
            If Trim(Cli.Cl_Cve_Cliente) = "" Or Trim(Cli.Cl_Descripcion) = "" Then
                [Error] = "EL CLIENTE DEBE TENER CLAVE Y DESCRIPCION"
                Return False
            End If
            Return Guardar("Cliente", "Cl_Cve_Cliente", Cli, Nuevo)
        End Function

        ''' <summary>INSERT (nuevo) o UPDATE por la llave, con un parámetro por campo del registro.</summary>
        Private Function Guardar(Tabla As String, Llave As String, Registro As Object, Nuevo As Boolean) As Boolean
            Try
                Dim Campos() As Reflection.FieldInfo = Registro.GetType().GetFields()
                Dim Valores As New List(Of Object)
                Dim Nombres As New List(Of String)
                For Each c As Reflection.FieldInfo In Campos
                    Nombres.Add(c.Name)
                    Valores.Add(c.GetValue(Registro))
                Next
                Dim Sql As String
                If Nuevo Then
                    Sql = "INSERT INTO " & Tabla & " (" & Join(Nombres.ToArray, ", ") & ", Oper_Alta, Fecha_Alta) VALUES ("
                    For i As Integer = 0 To Nombres.Count - 1
                        Sql &= "@p" & i & ", "
                    Next
                    Sql &= "@p" & Nombres.Count & ", GETDATE())"
                Else
                    Sql = "UPDATE " & Tabla & " SET "
                    For i As Integer = 0 To Nombres.Count - 1
                        Sql &= Nombres(i) & " = @p" & i & ", "
                    Next
                    Sql &= "Oper_Ult_Modif = @p" & Nombres.Count & ", Fecha_Ult_Modif = GETDATE() WHERE " & Llave & " = @p" & Nombres.IndexOf(Llave)
                End If
                Valores.Add(Operador())
                Ejecutar(Sql, Valores.ToArray)
                Return True
            Catch ex As Exception
                [Error] = ex.Message
                Return False
            End Try
        End Function

    End Class

End Namespace
