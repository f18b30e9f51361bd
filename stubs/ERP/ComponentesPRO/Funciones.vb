' Stand-in del componente funcionesPRO del ERP (clase Funciones, creada con CreateObject("funcionesPRO.Funciones")).
' Folios y consecutivos (tabla Folio), formatos de fecha para SQL, búsqueda de una clave, tipo de cambio (Moneda)
' y la bitácora del call center (Call_Center_Log); todo en la conexión y la transacción de la sesión.
Namespace funcionesPRO

    Public Class Funciones

        Public Property [Error] As String = ""

        ''' <summary>Siguiente folio del documento en la empresa actual (los que llaman pasan Base vacía).</summary>
        Public Function GetDBKey(Base As String, Tabla As String) As String
            Try
                Return Siguiente_Folio(UCase(Tabla))
            Catch ex As Exception
                [Error] = "GetDBKey(); " & ex.Message
                Return ""
            End Try
        End Function

        Public Function Get_AutoClave(Catalogo As String, Clave As String) As String
            Return GetDBKey_Catalogo(Catalogo, Clave, "")
        End Function

        ''' <summary>Siguiente clave del catálogo: la cuenta sigue en Folio (Catalogo.Clave), empieza después de la
        ''' clave mayor del catálogo (con la condición Parametros) y se rellena con ceros a su largo.</summary>
        Public Function GetDBKey_Catalogo(Catalogo As String, Clave As String, Parametros As String) As String
            Try
                Dim sMaxima As String = Leer("SELECT MAX(" & Clave & ") FROM " & Catalogo & If(Parametros <> "", " WHERE " & Parametros, ""))(0).ToString
                Dim sTabla As String = UCase(Catalogo & "." & Clave)
                If Leer("SELECT NULL FROM Folio WHERE Fl_Tabla = @p0", sTabla) Is Nothing Then
                    Ejecutar("INSERT INTO Folio (Fl_Tabla, Fl_Folio) VALUES (@p0, @p1)", sTabla, CLng(Val(sMaxima)))
                End If
                Return Siguiente_Folio(sTabla).PadLeft(Len(sMaxima), "0"c)
            Catch ex As Exception
                [Error] = "GetDBKey_Catalogo(); " & ex.Message
                Return ""
            End Try
        End Function

        Public Function GetDate() As Date
            Return Now
        End Function

        Public Function FormatFH(Fecha As Date) As String
            Return Format(Fecha, "yyyy-MM-dd HH:mm:ss")
        End Function

        Public Function FormatF(Fecha As Date) As String
            Return Format(Fecha, "yyyy-MM-dd")
        End Function

        ''' <summary>Campo Regreso del registro de Tabla cuyo Campo vale Valor, o "" si no existe.</summary>
        Public Function Existe_Clave(Tabla As String, Campo As String, Valor As String, Regreso As String) As String
            Dim Fila() As Object = Leer("SELECT " & Regreso & " FROM " & Tabla & " WHERE " & Campo & " = @p0", Valor)
            If Fila Is Nothing Then Return ""
            Return Fila(0).ToString
        End Function

        Public Function GetCallCenterFolio(Sucursal As String) As String
            Return Siguiente_Folio("CALL_CENTER_LOG")
        End Function

        Public Sub CallCenterLog(Sucursal As String, Folio As String, Accion As String, Tabla As String, Documento As String, Valor As String)
            Ejecutar("INSERT INTO Call_Center_Log (Ccl_Folio, Sc_Cve_Sucursal, Ccl_Accion, Ccl_Tabla, Ccl_Documento, Ccl_Valor, Oper_Alta, Fecha_Alta) " &
                     "VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, GETDATE())", Folio, Sucursal, Accion, Tabla, Documento, Valor, Operador())
        End Sub

        ''' <summary>Tipo de cambio de la moneda (1 si no tiene).</summary>
        Public Function Get_Tipo_Cambio(Moneda As String, Fecha As Date) As Double
            Dim Fila() As Object = Leer("SELECT Mo_Tipo_Cambio FROM Moneda WHERE Mo_Cve_Moneda = @p0", Moneda)
            If Fila Is Nothing Then Return 1
            Return CDbl(Fila(0))
        End Function

    End Class

End Namespace

' Funciones de apoyo de los stand-ins de WebServiceSelreRio.
Friend Module Comun

    Friend Function Existe(Tabla As String, Campo As String, Valor As String) As Boolean
        Return Leer("SELECT NULL FROM " & Tabla & " WHERE " & Campo & " = @p0", Valor) IsNot Nothing
    End Function

    Friend Function Operador() As String
        Return variablesPRO.Variables.Actual.OperadorActual
    End Function

    ''' <summary>Encabezado de un documento: el cliente debe existir; Insertar recibe los Valores (@p0, @p1, ...). "" o el error.</summary>
    Friend Function Insertar_Encabezado(Cliente As String, Insertar As String, ParamArray Valores() As Object) As String
        Try
            If Not Existe("Cliente", "Cl_Cve_Cliente", Cliente) Then Return "EL CLIENTE: " & Cliente & ", NO EXISTE"
            Ejecutar(Insertar, Valores)
            Return ""
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function

    ''' <summary>Línea de detalle de un documento: el producto debe existir; Insertar recibe folio, producto, cantidad,
    ''' precio e importe (@p0 a @p4) y Totalizar suma el importe (@p0) al encabezado del folio (@p1). "" o el error.</summary>
    Friend Function Agregar_Linea(Insertar As String, Totalizar As String, Folio As String, Producto As String, Cantidad As Double, Precio As Double) As String
        Try
            If Not Existe("Producto", "Pr_Cve_Producto", Producto) Then Return "EL PRODUCTO: " & Producto & ", NO EXISTE"
            Ejecutar(Insertar, Folio, Producto, Cantidad, Precio, Cantidad * Precio)
            Ejecutar(Totalizar, Cantidad * Precio, Folio)
            Return ""
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function

    ''' <summary>Suma la cantidad (negativa para sacar) a la existencia del producto en la sucursal y almacén.</summary>
    Friend Sub Existencia(Producto As String, Sucursal As String, Almacen As String, Cantidad As Double)
        If Leer("SELECT NULL FROM Existencia WHERE Pr_Cve_Producto = @p0 AND Sc_Cve_Sucursal = @p1 AND Al_Cve_Almacen = @p2", Producto, Sucursal, Almacen) Is Nothing Then
            Ejecutar("INSERT INTO Existencia (Pr_Cve_Producto, Sc_Cve_Sucursal, Al_Cve_Almacen, Ex_Cantidad_Control_1) VALUES (@p0, @p1, @p2, @p3)", Producto, Sucursal, Almacen, Cantidad)
        Else
            Ejecutar("UPDATE Existencia SET Ex_Cantidad_Control_1 = Ex_Cantidad_Control_1 + @p0 WHERE Pr_Cve_Producto = @p1 AND Sc_Cve_Sucursal = @p2 AND Al_Cve_Almacen = @p3", Cantidad, Producto, Sucursal, Almacen)
        End If
    End Sub

End Module
