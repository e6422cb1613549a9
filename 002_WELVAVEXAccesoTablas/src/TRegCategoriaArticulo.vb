' Holds one category row as plain properties, each reading and writing only its own private field,
' with no validation, events or values computed from other fields. Callers fill it one property at
' a time, and Initialize gives the category-level fields empty defaults so an instance can be
' reused. Strings and the update date differ between a new instance and a reset one, which matters
' to any code that tests whether a field was filled in.
Namespace WELVAVEX.AccesoTablas
''' <summary>
''' A product category with up to four sub-category levels, each with its own id, consecutive number
''' and name. It also holds page title and description text, image paths and a stock figure.
''' </summary>
Public Class TRegCategoriaArticulo
    ''' <summary>
    ''' Reset to 0 by Initialize, the same value a new instance starts with, so a 0 here cannot tell
    ''' a reset record from one never filled.
    ''' </summary>
    Private _Emp_Id As Integer
    Public Property Emp_Id() As Integer
        Get
            Return Me._Emp_Id
        End Get
        Set(ByVal value As Integer)
            Me._Emp_Id = value
        End Set
    End Property
    ''' <summary>
    ''' Initialize never touches the four ConsecutivoSubCategoria values or the SubCategoria ids and
    ''' names. They keep whatever was last assigned.
    ''' </summary>
    Private _ConsecutivoSubCategoria As Integer
    Public Property ConsecutivoSubCategoria() As Integer
        Get
            Return Me._ConsecutivoSubCategoria
        End Get
        Set(ByVal value As Integer)
            Me._ConsecutivoSubCategoria = value
        End Set
    End Property
    Private _ConsecutivoSubCategoria2 As Integer
    Public Property ConsecutivoSubCategoria2() As Integer
        Get
            Return Me._ConsecutivoSubCategoria2
        End Get
        Set(ByVal value As Integer)
            Me._ConsecutivoSubCategoria2 = value
        End Set
    End Property
    Private _ConsecutivoSubCategoria3 As Integer
    Public Property ConsecutivoSubCategoria3() As Integer
        Get
            Return Me._ConsecutivoSubCategoria3
        End Get
        Set(ByVal value As Integer)
            Me._ConsecutivoSubCategoria3 = value
        End Set
    End Property
    Private _ConsecutivoSubCategoria4 As Integer
    Public Property ConsecutivoSubCategoria4() As Integer
        Get
            Return Me._ConsecutivoSubCategoria4
        End Get
        Set(ByVal value As Integer)
            Me._ConsecutivoSubCategoria4 = value
        End Set
    End Property
    ''' <summary>
    ''' Level 1 of four parallel slots: SubCategoria_Id, ConsecutivoSubCategoria and
    ''' SubCategoriaNombre go together, and levels 2 to 4 repeat the pattern. Nothing here requires
    ''' a deeper level to be empty when a shallower one is 0.
    ''' </summary>
    Private _SubCategoria_Id As Integer
    Public Property SubCategoria_Id() As Integer
        Get
            Return Me._SubCategoria_Id
        End Get
        Set(ByVal value As Integer)
            Me._SubCategoria_Id = value
        End Set
    End Property
    Private _SubCategoria2_Id As Integer
    Public Property SubCategoria2_Id() As Integer
        Get
            Return Me._SubCategoria2_Id
        End Get
        Set(ByVal value As Integer)
            Me._SubCategoria2_Id = value
        End Set
    End Property
    Private _SubCategoria3_Id As Integer
    Public Property SubCategoria3_Id() As Integer
        Get
            Return Me._SubCategoria3_Id
        End Get
        Set(ByVal value As Integer)
            Me._SubCategoria3_Id = value
        End Set
    End Property
    Private _SubCategoria4_Id As Integer
    Public Property SubCategoria4_Id() As Integer
        Get
            Return Me._SubCategoria4_Id
        End Get
        Set(ByVal value As Integer)
            Me._SubCategoria4_Id = value
        End Set
    End Property
    ''' <summary>
    ''' Stored apart from the four sub-category ids; no property derives one from another or checks
    ''' that they belong together.
    ''' </summary>
    Private _Categoria_Id As Integer
    Public Property Categoria_Id() As Integer
        Get
            Return Me._Categoria_Id
        End Get
        Set(ByVal value As Integer)
            Me._Categoria_Id = value
        End Set
    End Property
    ''' <summary>
    ''' Nothing on a new instance but "" after Initialize, so a check for a missing name should
    ''' accept both.
    ''' </summary>
    Private _Nombre As String
    Public Property Nombre() As String
        Get
            Return Me._Nombre
        End Get
        Set(ByVal value As String)
            Me._Nombre = value
        End Set
    End Property
    Private _SubCategoriaNombre As String
    Public Property SubCategoriaNombre() As String
        Get
            Return Me._SubCategoriaNombre
        End Get
        Set(ByVal value As String)
            Me._SubCategoriaNombre = value
        End Set
    End Property
    Private _SubCategoria2Nombre As String
    Public Property SubCategoria2Nombre() As String
        Get
            Return Me._SubCategoria2Nombre
        End Get
        Set(ByVal value As String)
            Me._SubCategoria2Nombre = value
        End Set
    End Property
    Private _SubCategoria3Nombre As String
    Public Property SubCategoria3Nombre() As String
        Get
            Return Me._SubCategoria3Nombre
        End Get
        Set(ByVal value As String)
            Me._SubCategoria3Nombre = value
        End Set
    End Property
    Private _SubCategoria4Nombre As String
    Public Property SubCategoria4Nombre() As String
        Get
            Return Me._SubCategoria4Nombre
        End Get
        Set(ByVal value As String)
            Me._SubCategoria4Nombre = value
        End Set
    End Property
    ''' <summary>
    ''' A new instance holds DateTime.MinValue, while Initialize stores 1900-01-01, so a test for an
    ''' unset date has to cover both values.
    ''' </summary>
    Private _Fec_Actualizacion As DateTime
    Public Property Fec_Actualizacion() As DateTime
        Get
            Return Me._Fec_Actualizacion
        End Get
        Set(ByVal value As DateTime)
            Me._Fec_Actualizacion = value
        End Set
    End Property
    ''' <summary>
    ''' Title and description text are stored as given, with no length or format check.
    ''' </summary>
    Private _Etiqueta_Titulo As String
    Public Property Etiqueta_Titulo() As String
        Get
            Return Me._Etiqueta_Titulo
        End Get
        Set(ByVal value As String)
            Me._Etiqueta_Titulo = value
        End Set
    End Property
    Private _Meta_Descripcion As String
    Public Property Meta_Descripcion() As String
        Get
            Return Me._Meta_Descripcion
        End Get
        Set(ByVal value As String)
            Me._Meta_Descripcion = value
        End Set
    End Property
    ''' <summary>
    ''' The property is Existencia but the field is _Existencias. Search for both when renaming.
    ''' </summary>
    Private _Existencias As Double
    ''' <summary>
    ''' Double, so fractional and negative stock figures pass through unchanged; Initialize sets 0.
    ''' </summary>
    Public Property Existencia() As Double
        Get
            Return Me._Existencias
        End Get
        Set(ByVal value As Double)
            Me._Existencias = value
        End Set
    End Property
    ''' <summary>
    ''' The image paths and Imagen_Tipo are plain strings; nothing here checks that a file exists or
    ''' that the type matches the path.
    ''' </summary>
    Private _Imagen_Path_Encabezado As String
    Public Property Imagen_Path_Encabezado() As String
        Get
            Return Me._Imagen_Path_Encabezado
        End Get
        Set(ByVal value As String)
            Me._Imagen_Path_Encabezado = value
        End Set
    End Property
    Private _Imagen_Path_Menu As String
    Public Property Imagen_Path_Menu() As String
        Get
            Return Me._Imagen_Path_Menu
        End Get
        Set(ByVal value As String)
            Me._Imagen_Path_Menu = value
        End Set
    End Property
    Private _Imagen_Tipo As String
    Public Property Imagen_Tipo() As String
        Get
            Return Me._Imagen_Tipo
        End Get
        Set(ByVal value As String)
            Me._Imagen_Tipo = value
        End Set
    End Property

    ''' <summary>
    ''' Resets only the category-level fields. After Initialize, a reused instance still holds the
    ''' old sub-category ids, consecutive numbers and names, so clear those separately. On a fresh
    ''' instance they are 0 and Nothing.
    ''' </summary>
    Public Sub Initialize()
        ' Each assignment is independent, so the order has no effect; a field added to this class
        ' must be added here too, or it will survive a reset like the sub-category fields.
        Me._Emp_Id = 0
        Me._Categoria_Id = 0
        ' Empty string rather than Nothing, so Nombre.Length and similar calls work right after a
        ' reset.
        Me._Nombre = ""
        ' Converted from the string at run time; the reset date is 1900-01-01.
        Me._Fec_Actualizacion = "1900/01/01"
        Me._Etiqueta_Titulo = ""
        Me._Meta_Descripcion = ""
        Me._Existencias = 0
        Me._Imagen_Path_Encabezado = ""
        Me._Imagen_Path_Menu = ""
        Me._Imagen_Tipo = ""
    End Sub
End Class
End Namespace
