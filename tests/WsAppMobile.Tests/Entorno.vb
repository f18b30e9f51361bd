' Entorno de las pruebas de WsAppMobile: carga en el SQL stand-in (SQLSTUB_PUERTO, sa / Prueba.2024) el esquema
' del ERP (stubs/ERP/seguridad.sql y empresa.sql) y los datos de datos.sql, y llama al servicio ya arrancado
' (WSAPPMOBILE_URL) como la aplicación móvil: POST de campos de formulario a /Documento.asmx/Metodo.
Imports System.Net
Imports System.Web.Script.Serialization

Public Class Entorno

    Public Shared ReadOnly Servidor As String = BaseDeDatos.Servidor
    Private Shared ReadOnly Url As String = Environment.GetEnvironmentVariable("WSAPPMOBILE_URL")

    Public Sub New()
        Recargar(New Dictionary(Of String, String()) From {
            {"Seguridad", {"seguridad.sql"}}, {"MOVIL_NORTE", {"empresa.sql"}}, {"MOVIL_SUR", {"empresa.sql"}}})
    End Sub

    ''' <summary>Filas de una consulta en la base indicada.</summary>
    Public Shared Function Consultar(Base As String, Sql As String) As List(Of Object())
        Return BaseDeDatos.Consultar(Base, Sql)
    End Function

    ''' <summary>Llama un método del servicio con los campos (nombre, valor, nombre, valor, ...) y devuelve su JSON.</summary>
    Public Shared Function Llamar(Metodo As String, ParamArray Campos() As String) As Dictionary(Of String, Object)
        Dim Formulario As New Collections.Specialized.NameValueCollection
        For i As Integer = 0 To Campos.Length - 1 Step 2
            Formulario.Add(Campos(i), Campos(i + 1))
        Next
        Using wc As New WebClient
            Dim Respuesta As Byte() = wc.UploadValues(Url & "/Documento.asmx/" & Metodo, Formulario)
            Return New JavaScriptSerializer().Deserialize(Of Dictionary(Of String, Object))(Text.Encoding.UTF8.GetString(Respuesta))
        End Using
    End Function

End Class
