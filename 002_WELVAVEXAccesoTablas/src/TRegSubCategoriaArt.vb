' Carries one article subcategory row: company, category and subcategory identifiers, a name and
' an update stamp, plus a block of text fields for store presentation (title tag, meta
' description, two image paths and an image type). Each property only stores and returns its
' field. Initialize resets the base fields first and then the store fields, leaving every string
' empty and the stamp at 1900-01-01.
Namespace WELVAVEX.AccesoTablas
Public Class TRegSubCategoriaArt
    Private _Emp_Id As Integer
    ''' <summary>
    ''' Categoria_Id and SubCategoria_Id are independent integers; nothing here checks that the
    ''' subcategory belongs to the category.
    ''' </summary>
    Private _Categoria_Id As Integer
    Private _SubCategoria_Id As Integer
    Private _Nombre As String

    Private _Fec_Actualizacion As Date
    '-----------------------------------------------------------------------------------
    'INICIO E-COMMERCE
    'Campos para e-commerce
    Private _Etiqueta_Titulo As String
    ''' <summary>
    ''' Plain text with no length limit or escaping applied here; whatever is assigned is returned
    ''' unchanged.
    ''' </summary>
    Private _Meta_Descripcion As String

    ''' <summary>
    ''' Paths are kept as given, with no check that the text is a valid path or that a file exists.
    ''' Imagen_Tipo is likewise free text, with no link to the extensions in either path.
    ''' </summary>
    Private _Imagen_Path_Encabezado As String
    Private _Imagen_Path_Menu As String
    Private _Imagen_Tipo As String
    'FIN E-COMMERCE
    '-----------------------------------------------------------------------------------

    Public Property Emp_Id As Integer
        Get
            Return _Emp_Id
        End Get
        Set(value As Integer)
            _Emp_Id = value
        End Set
    End Property

    Public Property Categoria_Id As Integer
        Get
            Return _Categoria_Id
        End Get
        Set(value As Integer)
            _Categoria_Id = value
        End Set
    End Property

    Public Property SubCategoria_Id As Integer
        Get
            Return _SubCategoria_Id
        End Get
        Set(value As Integer)
            _SubCategoria_Id = value
        End Set
    End Property

    Public Property Nombre As String
        Get
            Return _Nombre
        End Get
        Set(value As String)
            _Nombre = value
        End Set
    End Property

    Public Property Fec_Actualizacion As Date
        Get
            Return _Fec_Actualizacion
        End Get
        Set(value As Date)
            _Fec_Actualizacion = value
        End Set
    End Property

    '-----------------------------------------------------------------------------------
    'INICIO E-COMMERCE
    'Campos para e-commerce
    Public Property Etiqueta_Titulo As String
        Get
            Return _Etiqueta_Titulo
        End Get
        Set(value As String)
            _Etiqueta_Titulo = value
        End Set
    End Property

    Public Property Meta_Descripcion As String
        Get
            Return _Meta_Descripcion
        End Get
        Set(value As String)
            _Meta_Descripcion = value
        End Set
    End Property

    Public Property Imagen_Path_Encabezado As String
        Get
            Return _Imagen_Path_Encabezado
        End Get
        Set(value As String)
            _Imagen_Path_Encabezado = value
        End Set
    End Property

    Public Property Imagen_Path_Menu As String
        Get
            Return _Imagen_Path_Menu
        End Get
        Set(value As String)
            _Imagen_Path_Menu = value
        End Set
    End Property

    Public Property Imagen_Tipo As String
        Get
            Return _Imagen_Tipo
        End Get
        Set(value As String)
            _Imagen_Tipo = value
        End Set
    End Property
    'FIN E-COMMERCE
    '-----------------------------------------------------------------------------------

    Public Sub Initialize()
        Me._Emp_Id = 0
        Me._Categoria_Id = 0
        Me._SubCategoria_Id = 0
        Me._Nombre = ""
        ' Implicit String-to-Date conversion under Option Strict Off; 1900-01-01 replaces the
        ' #1/1/0001# default an unassigned Date would hold.
        Me._Fec_Actualizacion = "1900/01/01"
        '-----------------------------------------------------------------------------------
        'INICIO E-COMMERCE
        'Campos para e-commerce
        Me._Etiqueta_Titulo = ""
        Me._Meta_Descripcion = ""
        Me._Imagen_Path_Encabezado = ""
        Me._Imagen_Path_Menu = ""
        Me._Imagen_Tipo = ""
        'FIN E-COMMERCE
        '-----------------------------------------------------------------------------------
    End Sub
End Class
End Namespace
