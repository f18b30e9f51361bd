' Compartido por las pruebas de WsAppMobile y de WebServiceSelreRio: las bases del SQL stand-in (SQLSTUB_PUERTO,
' sa / Prueba.2024), que se vuelven a crear con el esquema del ERP (stubs/ERP) y los datos de cada prueba (datos.sql).
Imports System.IO

Public Module BaseDeDatos

    Public ReadOnly Servidor As String = "127.0.0.1," & Environment.GetEnvironmentVariable("SQLSTUB_PUERTO")

    ''' <summary>Deja cada base sin tablas, le corre sus scripts de stubs/ERP y al final corre datos.sql.</summary>
    Public Sub Recargar(Bases As Dictionary(Of String, String()))
        Dim Erp As String = AppDomain.CurrentDomain.BaseDirectory
        While Not Directory.Exists(Path.Combine(Erp, "stubs", "ERP"))
            Erp = Path.GetDirectoryName(Erp.TrimEnd("/"c))
        End While
        Erp = Path.Combine(Erp, "stubs", "ERP")

        Using cn As SqlConnection = Abrir("master")
            For Each b In Bases
                If Consultar(cn, "SELECT name FROM sys.databases WHERE name = '" & b.Key & "'").Count = 0 Then
                    Ejecutar(cn, "CREATE DATABASE [" & b.Key & "]")
                End If
                Ejecutar(cn, "USE [" & b.Key & "]")
                For Each t In Consultar(cn, "SELECT name FROM sys.objects WHERE type = 'U'")
                    Ejecutar(cn, "DROP TABLE [" & t(0).ToString & "]")
                Next
                For Each Script In b.Value
                    Lotes(cn, Path.Combine(Erp, Script))
                Next
            Next
            Lotes(cn, Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "datos.sql"))
        End Using
    End Sub

    Private Sub Lotes(cn As SqlConnection, Archivo As String)
        For Each Lote In Text.RegularExpressions.Regex.Split(File.ReadAllText(Archivo), "^GO\s*$", Text.RegularExpressions.RegexOptions.Multiline)
            If Lote.Trim <> "" Then Ejecutar(cn, Lote)
        Next
    End Sub

    Private Function Abrir(Base As String) As SqlConnection
        Dim cn As New SqlConnection("Server=" & Servidor & ";User ID=sa;Password=Prueba.2024;Pooling=false;Initial Catalog=" & Base)
        cn.Open()
        Return cn
    End Function

    Public Sub Ejecutar(Base As String, Sql As String)
        Using cn As SqlConnection = Abrir(Base)
            Ejecutar(cn, Sql)
        End Using
    End Sub

    Private Sub Ejecutar(cn As SqlConnection, Sql As String)
        Using cmd As New SqlCommand(Sql, cn)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>Filas de una consulta en la base indicada.</summary>
    Public Function Consultar(Base As String, Sql As String) As List(Of Object())
        Using cn As SqlConnection = Abrir(Base)
            Return Consultar(cn, Sql)
        End Using
    End Function

    Private Function Consultar(cn As SqlConnection, Sql As String) As List(Of Object())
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

End Module
