Imports Microsoft.VisualBasic
Imports System.Web
Imports System.Data.SqlClient
Imports System.Web.Script.Serialization
Imports System.Collections.Generic

''' <summary>
''' Types declared inside a VB Module can be referenced by their own names anywhere in the project,
''' so callers can write oRespuesta instead of Clases.oRespuesta. The module itself holds no fields
''' or state of its own.
''' </summary>
Module Clases
    ''' <summary>
    ''' Every property here is a plain accessor over its backing field with no validation. Any mix
    ''' of values, Nothing included, is stored and read back unchanged.
    ''' </summary>
    Public Class oRespuesta
        ''' <summary>
        ''' Starts as Nothing until something assigns it. The setter accepts Nothing or an empty
        ''' string without complaint.
        ''' </summary>
        Private _Estatus As String
        Public Property Estatus() As String
            Get
                Return Me._Estatus
            End Get
            Set(ByVal value As String)
                Me._Estatus = value
            End Set
        End Property

        ''' <summary>
        ''' Free text like Estatus. Nothing in the class ties the value of Tipo to Numero or
        ''' Mensaje, so keeping them consistent is up to the code that fills the object.
        ''' </summary>
        Private _Tipo As String
        Public Property Tipo() As String
            Get
                Return Me._Tipo
            End Get
            Set(ByVal value As String)
                Me._Tipo = value
            End Set
        End Property

        ''' <summary>
        ''' Long defaults to 0, so a response whose Numero was never set reads as 0 and cannot be
        ''' told apart from one that was explicitly set to 0.
        ''' </summary>
        Private _Numero As Long
        Public Property Numero() As Long
            Get
                Return Me._Numero
            End Get
            Set(ByVal value As Long)
                Me._Numero = value
            End Set
        End Property

        Private _Mensaje As String
        Public Property Mensaje() As String
            Get
                Return Me._Mensaje
            End Get
            Set(ByVal value As String)
                Me._Mensaje = value
            End Set
        End Property

        ''' <summary>
        ''' Typed as Object, so one envelope can carry any payload, for example a single Producto or
        ''' a List(Of Disponibilidad). Readers must cast it back to the concrete type, and a wrong
        ''' cast fails only at run time.
        ''' </summary>
        Private _Resultado As Object
        Public Property Resultado() As Object
            Get
                Return Me._Resultado
            End Get
            Set(ByVal value As Object)
                Me._Resultado = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Carries one string and nothing else. A new instance has Nombre set to Nothing.
    ''' </summary>
    Public Class Base
        Private _Nombre As String
        Public Property Nombre() As String
            Get
                Return Me._Nombre
            End Get
            Set(ByVal value As String)
                Me._Nombre = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' All three strings are Nothing on a new instance. Nothing here links Clave to CodigoBarras or
    ''' checks the format of either.
    ''' </summary>
    Public Class Producto
        Private _Clave As String
        Public Property Clave() As String
            Get
                Return Me._Clave
            End Get
            Set(ByVal value As String)
                Me._Clave = value
            End Set
        End Property

        Private _Descripcion As String
        Public Property Descripcion() As String
            Get
                Return Me._Descripcion
            End Get
            Set(ByVal value As String)
                Me._Descripcion = value
            End Set
        End Property

        Private _CodigoBarras As String
        Public Property CodigoBarras() As String
            Get
                Return Me._CodigoBarras
            End Get
            Set(ByVal value As String)
                Me._CodigoBarras = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Pairs a SucursalCve/SucursalDesc with an AlmacenCve/AlmacenDesc and a quantity. Each key and
    ''' its description are set independently, so a key can be filled while its description is still
    ''' Nothing.
    ''' </summary>
    Public Class Existencia
        Private _SucursalCve As String
        Public Property SucursalCve() As String
            Get
                Return Me._SucursalCve
            End Get
            Set(ByVal value As String)
                Me._SucursalCve = value
            End Set
        End Property

        Private _SucursalDesc As String
        Public Property SucursalDesc() As String
            Get
                Return Me._SucursalDesc
            End Get
            Set(ByVal value As String)
                Me._SucursalDesc = value
            End Set
        End Property

        Private _AlmacenCve As String
        Public Property AlmacenCve() As String
            Get
                Return Me._AlmacenCve
            End Get
            Set(ByVal value As String)
                Me._AlmacenCve = value
            End Set
        End Property

        Private _AlmacenDesc As String
        Public Property AlmacenDesc() As String
            Get
                Return Me._AlmacenDesc
            End Get
            Set(ByVal value As String)
                Me._AlmacenDesc = value
            End Set
        End Property

        ''' <summary>
        ''' Double allows fractional quantities such as 2.5. A new Existencia reads 0.0 here, which
        ''' is the same value as an explicitly assigned zero.
        ''' </summary>
        Private _Cantidad As Double
        Public Property Cantidad() As Double
            Get
                Return Me._Cantidad
            End Get
            Set(ByVal value As Double)
                Me._Cantidad = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Holds a set of string Cve/Desc pairs plus Unidad, and nests a list of Existencia rows
    ''' through Existecia. All members are independent accessors with no defaults beyond Nothing.
    ''' </summary>
    Public Class Disponibilidad
        ''' <summary>
        ''' Clave and Descripcion share their names with members of Producto, but the two classes
        ''' have no common base type. Values must be copied across member by member.
        ''' </summary>
        Private _Clave As String
        Public Property Clave() As String
            Get
                Return Me._Clave
            End Get
            Set(ByVal value As String)
                Me._Clave = value
            End Set
        End Property

        Private _Descripcion As String
        Public Property Descripcion() As String
            Get
                Return Me._Descripcion
            End Get
            Set(ByVal value As String)
                Me._Descripcion = value
            End Set
        End Property

        ''' <summary>
        ''' Each ...Cve property is followed by its matching ...Desc property. The class does not
        ''' check that a key and its description belong together.
        ''' </summary>
        Private _CategoriaCve As String
        Public Property CategoriaCve() As String
            Get
                Return Me._CategoriaCve
            End Get
            Set(ByVal value As String)
                Me._CategoriaCve = value
            End Set
        End Property

        Private _CategoriaDesc As String
        Public Property CategoriaDesc() As String
            Get
                Return Me._CategoriaDesc
            End Get
            Set(ByVal value As String)
                Me._CategoriaDesc = value
            End Set
        End Property

        Private _DepartamentoCve As String
        Public Property DepartamentoCve() As String
            Get
                Return Me._DepartamentoCve
            End Get
            Set(ByVal value As String)
                Me._DepartamentoCve = value
            End Set
        End Property

        Private _DepartamentoDesc As String
        Public Property DepartamentoDesc() As String
            Get
                Return Me._DepartamentoDesc
            End Get
            Set(ByVal value As String)
                Me._DepartamentoDesc = value
            End Set
        End Property

        Private _MarcaCve As String
        Public Property MarcaCve() As String
            Get
                Return Me._MarcaCve
            End Get
            Set(ByVal value As String)
                Me._MarcaCve = value
            End Set
        End Property

        Private _MarcaDesc As String
        Public Property MarcaDesc() As String
            Get
                Return Me._MarcaDesc
            End Get
            Set(ByVal value As String)
                Me._MarcaDesc = value
            End Set
        End Property

        Private _LineaCve As String
        Public Property LineaCve() As String
            Get
                Return Me._LineaCve
            End Get
            Set(ByVal value As String)
                Me._LineaCve = value
            End Set
        End Property

        Private _LineaDesc As String
        Public Property LineaDesc() As String
            Get
                Return Me._LineaDesc
            End Get
            Set(ByVal value As String)
                Me._LineaDesc = value
            End Set
        End Property

        Private _FamiliaCve As String
        Public Property FamiliaCve() As String
            Get
                Return Me._FamiliaCve
            End Get
            Set(ByVal value As String)
                Me._FamiliaCve = value
            End Set
        End Property

        Private _FamiliaDesc As String
        Public Property FamiliaDesc() As String
            Get
                Return Me._FamiliaDesc
            End Get
            Set(ByVal value As String)
                Me._FamiliaDesc = value
            End Set
        End Property

        Private _SubfamiliaCve As String
        Public Property SubfamiliaCve() As String
            Get
                Return Me._SubfamiliaCve
            End Get
            Set(ByVal value As String)
                Me._SubfamiliaCve = value
            End Set
        End Property

        Private _SubfamiliaDesc As String
        Public Property SubfamiliaDesc() As String
            Get
                Return Me._SubfamiliaDesc
            End Get
            Set(ByVal value As String)
                Me._SubfamiliaDesc = value
            End Set
        End Property

        ''' <summary>
        ''' The only string in this class without a Cve/Desc partner.
        ''' </summary>
        Private _Unidad As String
        Public Property Unidad() As String
            Get
                Return Me._Unidad
            End Get
            Set(ByVal value As String)
                Me._Unidad = value
            End Set
        End Property


        ''' <summary>
        ''' No list is created here, so Existecia reads as Nothing until a caller assigns one.
        ''' Calling Add on it before that throws a NullReferenceException.
        ''' </summary>
        Private _Existecia As List(Of Existencia)
        Public Property Existecia() As List(Of Existencia)
            Get
                Return Me._Existecia
            End Get
            Set(ByVal value As List(Of Existencia))
                ' Stores the reference it is given, so the caller and this object share one list.
                ' Later changes made through either reference are visible to both.
                Me._Existecia = value
            End Set
        End Property


    End Class

    ''' <summary>
    ''' Holds five independent string properties, all Nothing on a new instance. The class applies
    ''' no defaults, ordering or validation.
    ''' </summary>
    Public Class Autorizacion
        Private _Tabla As String
        Public Property Tabla() As String
            Get
                Return Me._Tabla
            End Get
            Set(ByVal value As String)
                Me._Tabla = value
            End Set
        End Property

        ''' <summary>
        ''' Because Documento is a String, identifiers keep leading zeros and need not be numeric.
        ''' </summary>
        Private _Documento As String
        Public Property Documento() As String
            Get
                Return Me._Documento
            End Get
            Set(ByVal value As String)
                Me._Documento = value
            End Set
        End Property

        ''' <summary>
        ''' Unrelated to the Descripcion members of Producto and Disponibilidad despite the shared
        ''' name; each class keeps its own separate field.
        ''' </summary>
        Private _Descripcion As String
        Public Property Descripcion() As String
            Get
                Return Me._Descripcion
            End Get
            Set(ByVal value As String)
                Me._Descripcion = value
            End Set
        End Property

        Private _Solicitante As String
        Public Property Solicitante() As String
            Get
                Return Me._Solicitante
            End Get
            Set(ByVal value As String)
                Me._Solicitante = value
            End Set
        End Property

        ''' <summary>
        ''' Any string is accepted here, since the class enforces no list of allowed values.
        ''' </summary>
        Private _Estado As String
        Public Property Estado() As String
            Get
                Return Me._Estado
            End Get
            Set(ByVal value As String)
                Me._Estado = value
            End Set
        End Property

    End Class
End Module
