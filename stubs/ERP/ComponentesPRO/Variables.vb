' Stand-in del componente variablesPRO del ERP (clase Variables, creada con CreateObject("variablesPRO.Variables")).
' Guarda la sesión de trabajo: el servidor, la conexión ADODB, la empresa (base de datos) actual, la base de
' seguridad y los datos del operador que llena el inicio de sesión; cifra contraseñas (Encrypt) y lee las
' restricciones de la base de seguridad (Get_Restriccion).
' El servidor llega en el argumento /SERVER: de Iniciar (si no, del appSettings ERP_Servidor); GetValor lee las
' variables del ERP (tabla Variables de la base de seguridad). El usuario y la contraseña de SQL y el nombre de la
' base de seguridad se leen del appSettings del Web.config del sitio: ERP_Usuario, ERP_Password, ERP_BaseSeguridad.
Imports System.Configuration

Namespace variablesPRO

    Public Class Variables

        ' La última instancia conectada en este hilo: los demás componentes trabajan sobre su conexión.
        <ThreadStatic> Friend Shared Actual As Variables

        ' Llave del cifrado: la misma que usa DescargaPro (Clases.Crypto), para que una contraseña guardada sirva a ambos.
        Private Const Llave As String = "CRYPTO_KEY_PLACEHOLDER"

        Private _Usuario As String = ""
        Private _Password As String = ""
        Private _BaseActual As String = ""

        Public Property Sistema As String = ""
        Public Property Version As String = ""
        Public Property ErrDescripcion As String = ""
        Public Property Conexion_Server As String = ""
        Public Property Conexion As ADODB.Connection
        Public Property BaseSeguridad As String = ""
        Public Property SessionID As Long
        Public Property LoginId As String = ""
        Public Property EmpresaActual As String = ""
        Public Property OperadorActual As String = ""
        Public Property PasswordActual As String = ""
        Public Property NombreOperador As String = ""
        Public Property ZonaActual As String = ""
        Public Property SucursalActual As String = ""
        Public Property AlmacenActual As String = ""
        Public Property PerfilActual As String = ""
        Public Property NivelAcceso As Integer

        ''' <summary>Base de datos en uso; al cambiarla, la conexión pasa a esa base.</summary>
        Public Property BaseActual As String
            Get
                Return _BaseActual
            End Get
            Set(value As String)
                Conexion.Execute("USE [" & Replace(value, "]", "]]") & "]")
                _BaseActual = value
            End Set
        End Property

        ''' <summary>Toma el servidor de los argumentos (/SERVER:nombre) y la cuenta de SQL del Web.config.
        ''' Los otros dos parámetros se aceptan y no se usan.</summary>
        Public Function Iniciar(Argumentos As String, Opciones As String, Silencioso As Boolean) As Boolean
            Try
                Dim p As Integer = InStr(Argumentos, "/SERVER:", CompareMethod.Text)
                If p > 0 Then Conexion_Server = Split(Trim(Mid(Argumentos, p + 8)), " ")(0)

                _Usuario = ConfigurationManager.AppSettings("ERP_Usuario") & ""
                _Password = ConfigurationManager.AppSettings("ERP_Password") & ""
                BaseSeguridad = ConfigurationManager.AppSettings("ERP_BaseSeguridad") & ""
                If Conexion_Server = "" Then Conexion_Server = ConfigurationManager.AppSettings("ERP_Servidor") & ""

                If Conexion_Server = "" Then
                    ErrDescripcion = "NO SE ESPECIFICO EL SERVIDOR"
                    Return False
                End If
                If _Usuario = "" Or BaseSeguridad = "" Then
                    ErrDescripcion = "FALTAN ERP_Usuario O ERP_BaseSeguridad EN LA CONFIGURACION"
                    Return False
                End If
                Return True
            Catch ex As Exception
                ErrDescripcion = ex.Message
                Return False
            End Try
        End Function

        ''' <summary>Abre la conexión al servidor en la base de seguridad.</summary>
        Public Function Conectar(Silencioso As Boolean) As Boolean
            Try
                Dim cs As New SqlConnectionStringBuilder With {
                    .DataSource = Conexion_Server,
                    .UserID = _Usuario,
                    .Password = _Password,
                    .InitialCatalog = BaseSeguridad,
                    .Pooling = False
                }
                Conexion = New ADODB.Connection
                Conexion.Open(cs.ConnectionString)
                _BaseActual = BaseSeguridad
                Actual = Me
                Return True
            Catch ex As Exception
                ErrDescripcion = ex.Message
                Return False
            End Try
        End Function

        ''' <summary>Cifra o descifra (aplicado dos veces regresa el texto); sólo cambia los caracteres visibles
        ''' (del '!' al '~') y los deja en ese rango.</summary>
        Public Function Encrypt(Texto As String) As String
            If String.IsNullOrEmpty(Texto) Then Return Texto
            Dim sb As New System.Text.StringBuilder(Texto.Length)
            For i As Integer = 0 To Texto.Length - 1
                Dim c As Integer = AscW(Texto(i))
                If c >= 33 And c <= 126 Then
                    Dim k As Integer = AscW(Llave(i Mod Llave.Length)) + i
                    c = 33 + (((k - (c - 33)) Mod 94) + 94) Mod 94
                End If
                sb.Append(ChrW(c))
            Next
            Return sb.ToString()
        End Function

        ''' <summary>Valor de una variable del ERP (tabla Variables de la base de seguridad), o Defecto si no está.
        ''' Empresa y Tipo se aceptan y no se usan.</summary>
        Public Function GetValor(Nombre As String, Empresa As Integer, Tipo As String, Defecto As String) As Object
            Using cmd As SqlCommand = Conexion.Comando("SELECT Valor FROM " & BaseSeguridad & "..Variables WHERE Variable = @p0", Nombre)
                Dim v As Object = cmd.ExecuteScalar()
                If v Is Nothing OrElse IsDBNull(v) Then Return Defecto
                Return v.ToString
            End Using
        End Function

        ''' <summary>True si el perfil del operador tiene la restricción de la transacción en la empresa actual.</summary>
        Public Function Get_Restriccion(Menu As String, Restriccion As String) As Boolean
            Dim sql As String = "SELECT NULL FROM " & BaseSeguridad & "..Restricciones WHERE Perfil = @p0 AND Empresa = @p1 AND Menu = @p2 AND Restriccion = @p3"
            Using cmd As SqlCommand = Conexion.Comando(sql, PerfilActual, EmpresaActual, Menu, Restriccion), rd As SqlDataReader = cmd.ExecuteReader()
                Return rd.Read()
            End Using
        End Function

    End Class

End Namespace
