' Holds a department's key and name along with title, meta description and image path texts. Every
' property stores and returns its value unchanged, and Initialize clears them all.
Imports WELVAVEX.AccesoDatos
Namespace WELVAVEX.AccesoTablas
Public Class TRegDepartamento

    'Declaraciones Locales
    Private _Emp_Id As Integer
    Private _Depto_Id As Integer
    Private _Nombre As String
    ''' <summary>
    ''' The title, description and image fields are free text; no property checks their length or
    ''' format, or whether an image path exists.
    ''' </summary>
    Private _Etiqueta_Titulo As String
    Private _Meta_Descripcion As String
    Private _Imagen_Path_Encabezado As String
    Private _Imagen_Path_Menu As String
    Private _Imagen_Tipo As String


    Public Property Emp_Id() As Integer
        Get
            Return (_Emp_Id)
        End Get
        Set(value As Integer)
            _Emp_Id = value
        End Set
    End Property
    Public Property Depto_Id() As Integer
        Get
            Return (_Depto_Id)
        End Get
        Set(value As Integer)
            _Depto_Id = value
        End Set
    End Property
    Public Property Nombre() As String
        Get
            Return (_Nombre)
        End Get
        Set(value As String)
            _Nombre = value
        End Set
    End Property

    Public Property Etiqueta_Titulo() As String
        Get
            Return _Etiqueta_Titulo
        End Get
        Set(value As String)
            _Etiqueta_Titulo = value
        End Set
    End Property

    Public Property Meta_Descripcion() As String
        Get
            Return _Meta_Descripcion
        End Get
        Set(value As String)
            _Meta_Descripcion = value
        End Set
    End Property

    Public Property Imagen_Path_Encabezado() As String
        Get
            Return _Imagen_Path_Encabezado
        End Get
        Set(value As String)
            _Imagen_Path_Encabezado = value
        End Set
    End Property

    Public Property Imagen_Path_Menu() As String
        Get
            Return _Imagen_Path_Menu
        End Get
        Set(value As String)
            _Imagen_Path_Menu = value
        End Set
    End Property

    Public Property Imagen_Tipo() As String
        Get
            Return _Imagen_Tipo
        End Get
        Set(value As String)
            _Imagen_Tipo = value
        End Set
    End Property

    ''' <summary>
    ''' Every string goes to an empty string rather than Nothing. After a reset, Is Nothing tests on
    ''' these properties return False, while String.IsNullOrEmpty returns True.
    ''' </summary>
    Public Sub Initialize()
        _Emp_Id = Nothing
        _Depto_Id = Nothing
        _Nombre = ""
        _Etiqueta_Titulo = ""
        _Meta_Descripcion = ""
        _Imagen_Path_Encabezado = ""
        _Imagen_Path_Menu = ""
        _Imagen_Tipo = ""
    End Sub
End Class
End Namespace
