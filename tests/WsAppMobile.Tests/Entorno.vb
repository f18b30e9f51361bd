' Entorno de las pruebas de WsAppMobile: carga en el SQL stand-in (SQLSTUB_PUERTO, sa / Prueba.2024) el esquema
' del ERP (stubs/ERP/seguridad.sql y empresa.sql) y los datos de datos.sql, y llama al servicio ya arrancado
' (WSAPPMOBILE_URL) como la aplicación móvil: POST de campos de formulario a /Documento.asmx/Metodo.
Imports System.IO
Imports System.Net
Imports System.Web.Script.Serialization

Public Class Entorno

    Public Shared ReadOnly Servidor As String = "127.0.0.1," & Environment.GetEnvironmentVariable("SQLSTUB_PUERTO")
    Private Shared ReadOnly Url As String = Environment.GetEnvironmentVariable("WSAPPMOBILE_URL")

    Public Sub New()
        Dim Erp As String = AppDomain.CurrentDomain.BaseDirectory
        While Not Directory.Exists(Path.Combine(Erp, "stubs", "ERP"))
            Erp = Path.GetDirectoryName(Erp.TrimEnd("/"c))
        End While
        Erp = Path.Combine(Erp, "stubs", "ERP")

        Using cn As SqlConnection = Abrir("master")
            For Each b In {"Seguridad", "MOVIL_NORTE", "MOVIL_SUR"}
                If Consultar(cn, "SELECT name FROM sys.databases WHERE name = '" & b & "'").Count = 0 Then
                    Ejecutar(cn, "CREATE DATABASE [" & b & "]")
                End If
                Ejecutar(cn, "USE [" & b & "]")
                For Each t In Consultar(cn, "SELECT name FROM sys.objects WHERE type = 'U'")
                    Ejecutar(cn, "DROP TABLE [" & t(0).ToString & "]")
                Next
                Lotes(cn, Path.Combine(Erp, If(b = "Seguridad", "seguridad.sql", "empresa.sql")))
            Next
            Lotes(cn, Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "datos.sql"))
        End Using
    End Sub

    Private Shared Sub Lotes(cn As SqlConnection, Archivo As String)
        For Each Lote In Text.RegularExpressions.Regex.Split(File.ReadAllText(Archivo), "^GO\s*$", Text.RegularExpressions.RegexOptions.Multiline)
            If Lote.Trim <> "" Then Ejecutar(cn, Lote)
        Next
    End Sub

    Private Shared Function Abrir(Base As String) As SqlConnection
        Dim cn As New SqlConnection("Server=" & Servidor & ";User ID=sa;Password=Prueba.2024;Pooling=false;Initial Catalog=" & Base)
        cn.Open()
        Return cn
    End Function

    Private Shared Sub Ejecutar(cn As SqlConnection, Sql As String)
        Using cmd As New SqlCommand(Sql, cn)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    Private Shared Function Consultar(cn As SqlConnection, Sql As String) As List(Of Object())
        Dim Filas As New List(Of Object())
        Using cmd As New SqlCommand(Sql, cn), rd As SqlDataReader = cmd.ExecuteReader()
            While rd.Read()
                Dim f(rd.FieldCount - 1) As Object
                rd.GetValues(f)
                Filas.Add(f)
            End While
        End Using
        Return Filas
    End Function

    ''' <summary>Filas de una consulta en la base indicada.</summary>
    Public Shared Function Consultar(Base As String, Sql As String) As List(Of Object())
        Using cn As SqlConnection = Abrir(Base)
            Return Consultar(cn, Sql)
        End Using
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
