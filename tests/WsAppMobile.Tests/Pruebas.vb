' Pruebas de WsAppMobile contra el servicio arrancado, como lo llama la aplicación
' móvil, leyendo la respuesta JSON y las tablas del ERP.
Public Class Pruebas
    Implements IClassFixture(Of Entorno)

    ''' <summary>
    ''' Every test calls the running WsAppMobile service through Entorno.Llamar and checks the
    ''' Estatus and Numero of its JSON answer. Some tests also read the ERP tables through
    ''' Entorno.Consultar to confirm what the service wrote or left untouched. Pedir builds the
    ''' login fields the app sends with each call: ServerName, Empresa, Usuario and Password in that
    ''' order, followed by the call's own name/value pairs. The databases are loaded once by the
    ''' Entorno fixture and shared by all tests. Tests that authorize or cancel documents each use a
    ''' different folio, so their changes do not overlap.
    ''' </summary>
    Private Shared Function Pedir(Metodo As String, Empresa As String, Usuario As String, Password As String, ParamArray Otros() As String) As Dictionary(Of String, Object)
        Dim Campos As String() = {"ServerName", Entorno.Servidor, "Empresa", Empresa, "Usuario", Usuario, "Password", Password}
        Return Entorno.Llamar(Metodo, Campos.Concat(Otros).ToArray())
    End Function

    ''' <summary>
    ''' The JavaScriptSerializer turns a JSON array into an ArrayList of dictionaries, so
    ''' "Resultado" is cast item by item. This throws if the answer carries no list.
    ''' </summary>
    Private Shared Function Lista(r As Dictionary(Of String, Object)) As List(Of Dictionary(Of String, Object))
        Return CType(r("Resultado"), ArrayList).Cast(Of Dictionary(Of String, Object)).ToList()
    End Function

    ''' <summary>
    ''' Status and number are joined into one string so a failure shows both values side by side,
    ''' e.g. "RECHAZADO 2203" against "ACEPTADO 3001".
    ''' </summary>
    Private Shared Sub Esperar(Estatus As String, Numero As Integer, r As Dictionary(Of String, Object))
        Assert.Equal(Estatus & " " & Numero, r("Estatus") & " " & r("Numero"))
    End Sub

    ''' <summary>
    ''' Takes the first column of the first row; an empty result throws instead of returning "" as
    ''' Servicio.Valor does.
    ''' </summary>
    Private Shared Function Valor(Base As String, Sql As String) As Object
        Return Entorno.Consultar(Base, Sql)(0)(0)
    End Function

    ''' <summary>Conexiones abiertas (ESTABLISHED) hacia el SQL stand-in desde cualquier proceso de la máquina.</summary>
    Private Shared Function ConexionesAbiertas() As Integer
        ' /proc/net/tcp writes ports as four uppercase hex digits, so a port of 1433 becomes
        ' ":0599".
        Dim Puerto As String = ":" & CInt(Environment.GetEnvironmentVariable("SQLSTUB_PUERTO")).ToString("X4")
        ' After skipping the header, split column 2 is the remote address and column 3 the state,
        ' where "01" means ESTABLISHED. Only the IPv4 table is read.
        Return IO.File.ReadAllLines("/proc/net/tcp").Skip(1).Select(Function(l) l.Split({" "c}, StringSplitOptions.RemoveEmptyEntries)).Count(Function(c) c(2).EndsWith(Puerto) AndAlso c(3) = "01")
    End Function

    <Fact>
    Public Sub GetListaBD_lista_las_empresas()
        Dim r = Entorno.Llamar("GetListaBD", "ServerName", Entorno.Servidor)
        Esperar("ACEPTADO", 3001, r)
        Assert.Equal({"MOVIL_CENTRO", "MOVIL_NORTE", "MOVIL_SUR"}, Lista(r).Select(Function(e) e("Nombre").ToString()))
        ' A blank server name is refused before any company is listed.
        Esperar("RECHAZADO", 2101, Entorno.Llamar("GetListaBD", "ServerName", " "))
    End Sub

    <Fact>
    Public Sub Login_autoriza_al_operador()
        Dim r = Pedir("Login", "MOVIL_NORTE", "ADMIN", "Admin.2024")
        Esperar("ACEPTADO", 3000, r)
        Assert.Equal("AUTORIZADO", r("Mensaje"))
    End Sub

    <Theory>
    <InlineData("MOVIL_NORTE", "NADIE", "Admin.2024", 2202)>
    <InlineData("MOVIL_NORTE", "ADMIN", "Ventas.2024", 2203)>
    <InlineData("MOVIL_SUR", "VENDEDOR", "Ventas.2024", 104)>
    <InlineData("MOVIL_CENTRO", "ADMIN", "Admin.2024", 103)>
    <InlineData("MOVIL_NORTE", "ADMIN", "", 2101)>
    Public Sub Login_rechaza(Empresa As String, Usuario As String, Password As String, Numero As Integer)
        ' Each row pairs a company, user and password with the rejection number the service gives.
        Esperar("RECHAZADO", Numero, Pedir("Login", Empresa, Usuario, Password))
    End Sub

    <Fact>
    Public Sub GetListaProducto_busca_por_descripcion_y_cierra_la_sesion()
        Dim r = Pedir("GetListaProducto", "MOVIL_NORTE", "VENDEDOR", "Ventas.2024", "Producto", "TORNILLO")
        Esperar("ACEPTADO", 3001, r)
        Assert.Equal({"P001", "P002"}, Lista(r).Select(Function(p) p("Clave").ToString()))

        ' The LOGIN folio counter holds the last session number; CDec and the "0" format drop any
        ' decimals, e.g. 12.0 becomes "12".
        Dim Folio As String = CDec(Valor("MOVIL_NORTE", "SELECT Fl_Folio FROM Folio WHERE Fl_Tabla = 'LOGIN'")).ToString("0")
        Dim Sesion = Entorno.Consultar("MOVIL_NORTE", "SELECT Lg_Usuario, Lg_Fecha_Salida FROM Login WHERE Lg_Folio = '" & Folio & "'")(0)
        Assert.Equal("VENDEDOR", Sesion(0))
        ' A filled exit date shows the service closed the session after answering.
        Assert.IsType(Of Date)(Sesion(1))

        r = Pedir("GetListaProducto", "MOVIL_NORTE", "VENDEDOR", "Ventas.2024", "Producto", "ZAPATO")
        ' No matching product gives 3002 with the message EOF, not an empty list under 3001.
        Esperar("ACEPTADO", 3002, r)
        Assert.Equal("EOF", r("Mensaje"))

        'LA BUSQUEDA, ACEPTADA O CON LA CONTRASEÑA EQUIVOCADA, NO DEJA CONEXIONES ABIERTAS
        Dim Antes As Integer = ConexionesAbiertas()
        For i As Integer = 1 To 3
            Pedir("GetListaProducto", "MOVIL_NORTE", "VENDEDOR", "Ventas.2024", "Producto", "TORNILLO")
            Esperar("RECHAZADO", 2203, Pedir("GetListaProducto", "MOVIL_NORTE", "VENDEDOR", "Otra.2024", "Producto", "TORNILLO"))
        Next
        ' Six calls, three accepted and three with a wrong password, must not raise the count
        ' above the starting figure.
        Assert.InRange(ConexionesAbiertas(), 0, Antes)

        'DOS EMPRESAS AL MISMO TIEMPO: CADA PETICION CONTESTA CON LA SUYA
        Dim Buscar = Function(Empresa As String) Enumerable.Range(1, 10).Select(Function(i) Pedir("GetListaProducto", Empresa, "ADMIN", "Admin.2024", "Producto", "TORNILLO")("Numero").ToString()).ToList()
        ' Both companies are searched at once, ten times each. Norte must always answer 3001 with
        ' rows and Sur always 3002, so an answer from the other company's database would fail.
        Dim Norte = Threading.Tasks.Task.Run(Function() Buscar("MOVIL_NORTE")), Sur = Threading.Tasks.Task.Run(Function() Buscar("MOVIL_SUR"))
        Assert.All(Norte.Result, Sub(n) Assert.Equal("3001", n))
        Assert.All(Sur.Result, Sub(n) Assert.Equal("3002", n))
    End Sub

    <Fact>
    Public Sub GetDisponibilidadProducto_da_existencias_por_sucursal_y_almacen()
        Dim r = Pedir("GetDisponibilidadProducto", "MOVIL_NORTE", "ADMIN", "Admin.2024", "CveProducto", "P001")
        Esperar("ACEPTADO", 3001, r)
        Dim p = Lista(r).Single()
        Assert.Equal("TORNILLO HEXAGONAL 1/4|FERRETERIA|ROSCADOS|PZA", String.Join("|", p("Descripcion"), p("CategoriaDesc"), p("SubfamiliaDesc"), p("Unidad")))
        ' "Existecia" is the key as the service writes it.
        Dim Existencias = CType(p("Existecia"), ArrayList).Cast(Of Dictionary(Of String, Object)).Select(
            Function(e) String.Join("|", e("SucursalCve"), e("SucursalDesc"), e("AlmacenCve"), e("AlmacenDesc"), CDbl(e("Cantidad")).ToString(Globalization.CultureInfo.InvariantCulture)))
        Assert.Equal({"01|MATRIZ|01|GENERAL|150.5", "02|SUCURSAL SUR|01|GENERAL SUR|30"}, Existencias)

        'EL INICIO DE SESION RECHAZADO NO DEJA LA CONEXION ABIERTA
        Dim Antes As Integer = ConexionesAbiertas()
        For i As Integer = 1 To 3
            Esperar("RECHAZADO", 2203, Pedir("GetDisponibilidadProducto", "MOVIL_NORTE", "ADMIN", "Otra.2024", "CveProducto", "P001"))
        Next
        Assert.InRange(ConexionesAbiertas(), 0, Antes)
    End Sub

    <Theory>
    <InlineData("ORDEN_COMPRA", "ORDEN_COMPRA:OC-1 ORDEN_COMPRA:OC-2")>
    <InlineData("GASTO_REGISTRO", "GASTO_REGISTRO:GR-1")>
    <InlineData("CHEQUE", "CHEQUE:CH-1")>
    <InlineData("", "CHEQUE:CH-1 GASTO_REGISTRO:GR-1 ORDEN_COMPRA:OC-1 ORDEN_COMPRA:OC-2")>
    Public Sub GetListaAutorizaciones_lista_los_documentos_por_autorizar(Tabla As String, Esperados As String)
        Dim r = Pedir("GetListaAutorizaciones", "MOVIL_SUR", "ADMIN", "Admin.2024", "Tabla", Tabla)
        Esperar("ACEPTADO", 3001, r)
        ' With an empty Tabla, documents from every table come back ordered by table and then by
        ' folio.
        Assert.Equal(Esperados, String.Join(" ", Lista(r).Select(Function(a) a("Tabla") & ":" & a("Documento"))))
        Assert.All(Lista(r), Sub(a) Assert.Equal("PXA", a("Estado")))
    End Sub

    <Theory>
    <InlineData("VENDEDOR", "Ventas.2024", "ORDEN_COMPRA", 3000)>
    <InlineData("COMPRADOR", "Compras.2024", "ORDEN_COMPRA", 105)>
    <InlineData("VENDEDOR", "Ventas.2024", "", 3000)>
    Public Sub GetListaAutorizaciones_rechaza_sin_permiso_o_restriccion(Usuario As String, Password As String, Tabla As String, Numero As Integer)
        ' VENDEDOR is refused with 3000 and COMPRADOR with 105, whether or not a table is given.
        Esperar("RECHAZADO", Numero, Pedir("GetListaAutorizaciones", "MOVIL_NORTE", Usuario, Password, "Tabla", Tabla))
    End Sub

    <Theory>
    <InlineData("ORDEN_COMPRA", "OC-A1", True, "AC")>
    <InlineData("ORDEN_COMPRA", "OC-C1", False, "CA")>
    <InlineData("GASTO_REGISTRO", "GR-A1", True, "AC")>
    <InlineData("GASTO_REGISTRO", "GR-C1", False, "CA")>
    <InlineData("CHEQUE", "CH-T1", True, "AC")>
    <InlineData("CHEQUE", "CH-C1", False, "CA")>
    Public Sub Autorizar_autoriza_o_cancela(Tabla As String, Documento As String, Autorizado As Boolean, Estado As String)
        Dim r = Pedir("Autorizar", "MOVIL_NORTE", "ADMIN", "Admin.2024", "Tabla", Tabla, "Documento", Documento, "Autorizado", Autorizado.ToString())
        Esperar("ACEPTADO", 3000, r)
        Assert.Equal(If(Autorizado, "AUTORIZADO", "CANCELADO"), r("Mensaje"))
        ' Each table keeps its folio in its own column, so the key is picked from the table name.
        Dim Clave As String = If(Tabla = "ORDEN_COMPRA", "Oc_Folio", If(Tabla = "CHEQUE", "Ch_Folio", "Gr_Folio"))
        Dim Fila = Entorno.Consultar("MOVIL_NORTE", "SELECT Es_Cve_Estado, Oper_Ult_Modif, Oper_Baja FROM " & Tabla & " WHERE " & Clave & " = '" & Documento & "'")(0)
        ' A cancel sets Oper_Baja to ADMIN, while an authorization leaves it empty, so the
        ' expected text ends in a blank.
        Assert.Equal(Estado & " ADMIN " & If(Autorizado, "", "ADMIN"), Fila(0) & " " & Fila(1) & " " & Fila(2).ToString())
    End Sub

    <Fact>
    Public Sub Autorizar_cheque_paga_su_gasto_por_comprobar()
        Esperar("ACEPTADO", 3000, Pedir("Autorizar", "MOVIL_NORTE", "ADMIN", "Admin.2024", "Tabla", "CHEQUE", "Documento", "CH-A1", "Autorizado", "true"))
        Assert.Equal("AC", Valor("MOVIL_NORTE", "SELECT Es_Cve_Estado FROM Cheque WHERE Ch_Folio = 'CH-A1'"))
        ' Authorizing cheque CH-A1 also moves its linked expense GC-1 to state PA.
        Assert.Equal("PA", Valor("MOVIL_NORTE", "SELECT Es_Cve_Estado FROM Gasto_x_Comprobar WHERE Gc_Folio = 'GC-1'"))
    End Sub

    <Theory>
    <InlineData("CH-X1", "AC", "CON ESTADO AC")>
    <InlineData("CH-N1", "PXA", "NO REQUIERE AUTORIZACION")>
    <InlineData("CH-NO", Nothing, "NO SE ENCONTRO EL DOCUMENTO")>
    Public Sub Autorizar_rechaza_el_cheque_y_deshace_la_transaccion(Documento As String, Estado As String, Mensaje As String)
        Dim r = Pedir("Autorizar", "MOVIL_NORTE", "ADMIN", "Admin.2024", "Tabla", "CHEQUE", "Documento", Documento, "Autorizado", "true")
        Esperar("RECHAZADO", 2300, r)
        Assert.Contains(Mensaje, r("Mensaje").ToString())
        Dim Fila = Entorno.Consultar("MOVIL_NORTE", "SELECT Es_Cve_Estado FROM Cheque WHERE Ch_Folio = '" & Documento & "'")
        ' The cheque keeps its earlier state, or stays missing for CH-NO, and no bank movement is
        ' written for it.
        Assert.Equal(Estado, Fila.Select(Function(f) f(0).ToString()).SingleOrDefault())
        Assert.Empty(Entorno.Consultar("MOVIL_NORTE", "SELECT Mb_Folio FROM Movimiento_Bancario WHERE Ch_Folio = '" & Documento & "'"))
        ' la sesión se cierra después del rechazo: no quedó una transacción abierta en la conexión
        Dim Folio As String = CDec(Valor("MOVIL_NORTE", "SELECT Fl_Folio FROM Folio WHERE Fl_Tabla = 'LOGIN'")).ToString("0")
        ' The last session still gets its exit date after the rejection.
        Assert.IsType(Of Date)(Valor("MOVIL_NORTE", "SELECT Lg_Fecha_Salida FROM Login WHERE Lg_Folio = '" & Folio & "'"))
    End Sub

End Class
