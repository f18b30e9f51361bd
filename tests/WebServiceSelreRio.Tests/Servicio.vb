' Entorno de las pruebas de WebServiceSelreRio: carga en el SQL stand-in (SQLSTUB_PUERTO, sa / Prueba.2024) el esquema
' del ERP (stubs/ERP/seguridad.sql, empresa.sql y selrerio.sql) y los datos de datos.sql, y llama al servicio ya
' arrancado (SELRERIO_URL) como los otros sistemas: POST de campos de formulario a /Documento.asmx/Metodo.
Imports System.Net

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class Servicio

    Private Shared ReadOnly Url As String = Environment.GetEnvironmentVariable("SELRERIO_URL")
    Public Const Empresa As String = "INGENIERIA"

    Public Sub New()
        Recargar(New Dictionary(Of String, String()) From {
            {"Seguridad", {"seguridad.sql"}}, {Empresa, {"empresa.sql", "selrerio.sql"}}})
        'EL SEGUIMIENTO DEL CRM ES DE HOY
        Ejecutar(Empresa, "INSERT INTO Seguimiento_CRM VALUES ('OPORTUNIDAD', 'OP1', 'E1', 'LLAMAR AL CLIENTE', '" & Format(Today, "yyyy-MM-dd") & "', 'AC')")
        'UNO SIN FECHA CUENTA COMO DE HOY
        Ejecutar(Empresa, "INSERT INTO Seguimiento_CRM VALUES ('OPORTUNIDAD', 'OP1', 'E1', 'SIN FECHA', NULL, 'AC')")
    End Sub

    ''' <summary>Filas de una consulta en la base de la empresa.</summary>
    Public Shared Function Consultar(Sql As String) As List(Of Object())
        Return BaseDeDatos.Consultar(Empresa, Sql)
    End Function

    ''' <summary>Primer valor de una consulta en la base de la empresa, como texto ("" si no hay filas).</summary>
    Public Shared Function Valor(Sql As String) As String
        Dim Filas = Consultar(Sql)
        If Filas.Count = 0 Then Return ""
        Return Filas(0)(0).ToString
    End Function

    ''' <summary>Llama un método del servicio con los campos (nombre, valor, ...) y devuelve la Respuesta que contesta.</summary>
    Public Shared Function Llamar(Metodo As String, ParamArray Campos() As String) As XmlDocument
        Dim Formulario As New Specialized.NameValueCollection
        For i As Integer = 0 To Campos.Length - 1 Step 2
            Formulario.Add(Campos(i), Campos(i + 1))
        Next
        Using wc As New WebClient
            Return Leer(Text.Encoding.UTF8.GetString(wc.UploadValues(Url & "/Documento.asmx/" & Metodo, Formulario)))
        End Using
    End Function

    ''' <summary>El servicio contesta un &lt;string&gt; cuyo texto es el XML de la Respuesta.</summary>
    Private Shared Function Leer(Texto As String) As XmlDocument
        Dim Envoltura As New XmlDocument
        Envoltura.LoadXml(Texto)
        Dim Respuesta As New XmlDocument
        If Envoltura.DocumentElement.InnerText <> "" Then Respuesta.LoadXml(Envoltura.DocumentElement.InnerText)
        Return Respuesta
    End Function

    ''' <summary>Documento XML con sus atributos y el contenido dado.</summary>
    Public Shared Function Documento(Tipo As String, Contenido As String, Optional Usuario As String = "WEB", Optional Password As String = "Web.2024") As String
        Return "<Documento Usuario='" & Usuario & "' Password='" & Password & "' Empresa='" & Empresa & "' Tipo='" & Tipo & "'>" & Contenido & "</Documento>"
    End Function

End Class
