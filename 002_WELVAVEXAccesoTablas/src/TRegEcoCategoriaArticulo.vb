' Describes a product category for a company and branch, with its name, status, page title text,
' meta description and two image references. Each property stores its value unchanged, with no
' validation. Callers should call Initialize so every text field is an empty string before partial
' filling.
Namespace WELVAVEX.AccesoTablas
Public Class TRegEcoCategoriaArticulo
    Private _Emp_Id As Integer
    ''' <summary>
    ''' Categories carry a branch key in addition to the company key, unlike the department record,
    ''' which has only the company.
    ''' </summary>
    Private _Suc_Id As Integer
    Private _Categoria_Id As Integer
    Private _Nombre As String
    Private _Estado As String
    ''' <summary>
    ''' The title and meta-description fields are free text, with no length limit enforced here.
    ''' </summary>
    Private _Etiqueta_Titulo As String
    Private _Meta_Descripcion As String
    ''' <summary>
    ''' The menu and header images are stored as plain strings. No check is made that they point to
    ''' existing files.
    ''' </summary>
    Private _Imagen_Menu As String
    Private _Imagen_Header As String

    Public Property Emp_Id() As Integer
        Get
            Return Me._Emp_Id
        End Get
        Set(ByVal Value As Integer)
            Me._Emp_Id = Value
        End Set
    End Property
    Public Property Suc_Id() As Integer
        Get
            Return Me._Suc_Id
        End Get
        Set(ByVal Value As Integer)
            Me._Suc_Id = Value
        End Set
    End Property
    Public Property Categoria_Id() As Integer
        Get
            Return Me._Categoria_Id
        End Get
        Set(ByVal Value As Integer)
            Me._Categoria_Id = Value
        End Set
    End Property
    Public Property Nombre() As String
        Get
            Return Me._Nombre
        End Get
        Set(ByVal Value As String)
            Me._Nombre = Value
        End Set
    End Property

    Public Property Estado() As String
        Get
            Return Me._Estado
        End Get
        Set(ByVal Value As String)
            Me._Estado = Value
        End Set
    End Property
    Public Property Etiqueta_Titulo() As String
        Get
            Return Me._Etiqueta_Titulo
        End Get
        Set(ByVal Value As String)
            Me._Etiqueta_Titulo = Value
        End Set
    End Property

    Public Property Meta_Descripcion() As String
        Get
            Return Me._Meta_Descripcion
        End Get
        Set(ByVal Value As String)
            Me._Meta_Descripcion = Value
        End Set
    End Property

    Public Property Imagen_Menu() As String
        Get
            Return Me._Imagen_Menu
        End Get
        Set(ByVal Value As String)
            Me._Imagen_Menu = Value
        End Set
    End Property

    Public Property Imagen_Header() As String
        Get
            Return Me._Imagen_Header
        End Get
        Set(ByVal Value As String)
            Me._Imagen_Header = Value
        End Set
    End Property

    ''' <summary>
    ''' Zeroes the three keys and empties every text field, including both image references.
    ''' </summary>
    Public Sub Initialize()
        Me._Emp_Id = 0
        Me._Suc_Id = 0
        Me._Categoria_Id = 0
        Me._Nombre = ""
        Me._Estado = ""
        Me._Etiqueta_Titulo = ""
        Me._Meta_Descripcion = ""
        Me._Imagen_Menu = ""
        Me._Imagen_Header = ""
    End Sub
End Class
End Namespace
