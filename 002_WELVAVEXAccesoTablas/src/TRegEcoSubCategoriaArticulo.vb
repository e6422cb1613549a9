' Holds one article subcategory record: the Emp_Id and Suc_Id it belongs to, the parent
' Categoria_Id, its own SubCategoria_Id, and display data such as a name, a title tag, a meta
' description and two image paths. All properties are direct get/set pass-throughs with no
' validation or derived values, so consistency between Categoria_Id and SubCategoria_Id is left to
' whoever fills the object.
Namespace WELVAVEX.AccesoTablas
Public Class TRegEcoSubCategoriaArticulo

    ''' <summary>
    ''' Emp_Id, Suc_Id, Categoria_Id and SubCategoria_Id together place the subcategory; the
    ''' remaining fields are descriptive text.
    ''' </summary>
    Private _Emp_Id As Integer
    Private _Suc_Id As Integer
    Private _Categoria_Id As Integer
    Private _SubCategoria_Id As Integer
    Private _Nombre As String
    Private _Etiqueta_Titulo As String
    Private _Meta_Descripcion As String
    Private _Imagen_Menu As String
    Private _Imagen_Header As String


    Public Property Emp_Id() As Integer
        Get
            Return _Emp_Id
        End Get
        Set(ByVal value As Integer)
            _Emp_Id = value
        End Set
    End Property

    Public Property Suc_Id() As Integer
        Get
            Return _Suc_Id
        End Get
        Set(ByVal value As Integer)
            _Suc_Id = value
        End Set
    End Property

    Public Property Categoria_Id() As Integer
        Get
            Return _Categoria_Id
        End Get
        Set(ByVal value As Integer)
            _Categoria_Id = value
        End Set
    End Property

    Public Property SubCategoria_Id() As Integer
        Get
            Return _SubCategoria_Id
        End Get
        Set(ByVal value As Integer)
            _SubCategoria_Id = value
        End Set
    End Property

    Public Property Nombre() As String
        Get
            Return _Nombre
        End Get
        Set(ByVal value As String)
            _Nombre = value
        End Set
    End Property

    Public Property Etiqueta_Titulo() As String
        Get
            Return _Etiqueta_Titulo
        End Get
        Set(ByVal value As String)
            _Etiqueta_Titulo = value
        End Set
    End Property

    Public Property Meta_Descripcion() As String
        Get
            Return _Meta_Descripcion
        End Get
        Set(ByVal value As String)
            _Meta_Descripcion = value
        End Set
    End Property

    Public Property Imagen_Menu() As String
        Get
            Return _Imagen_Menu
        End Get
        Set(ByVal value As String)
            _Imagen_Menu = value
        End Set
    End Property

    Public Property Imagen_Header() As String
        Get
            Return _Imagen_Header
        End Get
        Set(ByVal value As String)
            _Imagen_Header = value
        End Set
    End Property

    ''' <summary>
    ''' Sets every id to 0 and every text field to "". Until it is called, the string fields are
    ''' Nothing, so code that concatenates or measures them should run Initialize first.
    ''' </summary>
    Public Sub Initialize()
        _Emp_Id = 0
        _Suc_Id = 0
        _Categoria_Id = 0
        _SubCategoria_Id = 0
        _Nombre = ""
        _Etiqueta_Titulo = ""
        _Meta_Descripcion = ""
        _Imagen_Menu = ""
        _Imagen_Header = ""
    End Sub
End Class
End Namespace
