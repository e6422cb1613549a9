' Describes a department for a company, with its name, status, page title text, meta description
' and two image references, as plain get/set pairs. It mirrors the category record, but has no
' branch key. Text fields are Nothing until Initialize runs.
Namespace WELVAVEX.AccesoTablas
Public Class TRegEcoDepartamento
    Private _Emp_Id As Integer
    Private _Depto_Id As Integer
    Private _Nombre As String
    Private _Estado As String
    Private _Etiqueta_Titulo As String
    Private _Meta_Descripcion As String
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
    ''' <summary>
    ''' The public name Departamento_Id reads and writes the field _Depto_Id, so a search for one
    ''' name will not find the other.
    ''' </summary>
    Public Property Departamento_Id() As Integer
        Get
            Return Me._Depto_Id
        End Get
        Set(ByVal Value As Integer)
            Me._Depto_Id = Value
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
    ''' Sets both ids to zero and every text field, including both image references, to an empty
    ''' string.
    ''' </summary>
    Public Sub Initialize()
        Me._Emp_Id = 0
        Me._Depto_Id = 0
        Me._Nombre = ""
        Me._Estado = ""
        Me._Etiqueta_Titulo = ""
        Me._Meta_Descripcion = ""
        Me._Imagen_Menu = ""
        Me._Imagen_Header = ""
    End Sub
End Class
End Namespace
