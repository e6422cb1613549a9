Imports WELVAVEX.AccesoDatos
Namespace WELVAVEX.AccesoTablas
''' <summary>
''' Holds the column values of one favourite menu entry for a user. It neither reads nor writes the
''' database itself.
''' </summary>
Public Class TRegSegMenuFavoritos
    'Tabla de Favoritos del Menu

    'Campos de la tabla

    '001  Modulo_Id int(11) Yes
    '002  Menu_Id int(11) Yes
    '003  Usuario_Id int(11) Yes
    '004  Grupo_Id int(11) Yes
    '005  Grupo_Nombre varchar(255) Yes
    '006  Nombre varchar(255) Yes
    '007  Url varchar(500) Yes
    '008  Imagen varchar(20) Yes
    '009  Fec_Actualizacion datetime Yes

    Private _Modulo_Id As Integer
    Private _Menu_Id As Integer
    Private _Usuario_Id As Integer
    Private _Grupo_Id As Integer
    ''' <summary>
    ''' Setters store strings of any length. The varchar widths listed above are not checked here.
    ''' </summary>
    Private _Grupo_Nombre As String
    Private _Nombre As String
    Private _Url As String
    Private _Imagen As String
    Private _Fec_Actualizacion As DateTime

    'Propiedades de la tabla

    ' 001  Modulo_Id int(11) Yes
    Public Property Modulo_Id() As Integer
        Get
            Return _Modulo_Id
        End Get
        Set(ByVal Value As Integer)
            _Modulo_Id = Value
        End Set
    End Property
    ' 002  Menu_Id int(11) Yes
    Public Property Menu_Id() As Integer
        Get
            Return _Menu_Id
        End Get
        Set(ByVal Value As Integer)
            _Menu_Id = Value
        End Set
    End Property
    ' 003  Usuario_Id int(11) Yes
    Public Property Usuario_Id() As Integer
        Get
            Return _Usuario_Id
        End Get
        Set(ByVal Value As Integer)
            _Usuario_Id = Value
        End Set
    End Property
    ' 004  Grupo_Id int(11) Yes
    Public Property Grupo_Id() As Integer
        Get
            Return _Grupo_Id
        End Get
        Set(ByVal Value As Integer)
            _Grupo_Id = Value
        End Set
    End Property
    ' 005  Grupo_Nombre varchar(255) Yes
    Public Property Grupo_Nombre() As String
        Get
            Return _Grupo_Nombre
        End Get
        Set(ByVal Value As String)
            _Grupo_Nombre = Value
        End Set
    End Property
    ' 006  Nombre varchar(255) Yes
    Public Property Nombre() As String
        Get
            Return _Nombre
        End Get
        Set(ByVal Value As String)
            _Nombre = Value
        End Set
    End Property
    ' 007  Url varchar(500) Yes
    Public Property Url() As String
        Get
            Return _Url
        End Get
        Set(ByVal Value As String)
            _Url = Value
        End Set
    End Property
    ' 008  Imagen varchar(20) Yes
    Public Property Imagen() As String
        Get
            Return _Imagen
        End Get
        Set(ByVal Value As String)
            _Imagen = Value
        End Set
    End Property
    ' 009  Fec_Actualizacion datetime Yes
    Public Property Fec_Actualizacion() As DateTime
        Get
            Return _Fec_Actualizacion
        End Get
        Set(ByVal Value As DateTime)
            _Fec_Actualizacion = Value
        End Set
    End Property

    ''' <summary>
    ''' Resets every field to a default: numbers to 0, strings to empty rather than Nothing, and the
    ''' date to 1 January 1900.
    ''' </summary>
    Public Sub Initialize()
        _Modulo_Id = 0
        _Menu_Id = 0
        _Usuario_Id = 0
        _Grupo_Id = 0
        _Grupo_Nombre = ""
        _Nombre = ""
        _Url = ""
        _Imagen = ""
        ' The string literal is converted to DateTime at run time on assignment, which compiles
        ' only with Option Strict Off.
        _Fec_Actualizacion = "1900/01/01"
    End Sub
End Class
End Namespace
