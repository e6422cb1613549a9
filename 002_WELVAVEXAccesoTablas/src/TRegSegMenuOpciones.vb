Imports WELVAVEX.AccesoDatos
Namespace WELVAVEX.AccesoTablas
''' <summary>
''' Holds one option of a menu, with the menu name carried beside the ids. Unlike most records here
''' it has no update date.
''' </summary>
Public Class TRegSegMenuOpciones
    'Tabla de maestro de opciones de menu

    'Campos de la tabla

    '001  Modulo_Id int(11) Yes
    '002  Menu_Id int(11) Yes
    '003  Menu_Nombre varchar(255) Yes
    '004  Opcion_Id int(11) Yes
    '005  Nombre varchar(255) Yes
    '006  Url varchar(500) Yes
    '007  Imagen varchar(20) Yes
    '008  Validar bit(1) Yes
    '008b  DobleFactor bit(1) Yes

    Private _Modulo_Id As Integer
    Private _Menu_Id As Integer
    Private _Menu_Nombre As String
    Private _Opcion_Id As Integer
    Private _Nombre As String
    Private _Url As String
    Private _Imagen As String
    ''' <summary>
    ''' Validar and DobleFactor are bit columns held as Boolean, and Initialize sets both to False.
    ''' </summary>
    Private _Validar As Boolean
    Private _DobleFactor As Boolean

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
    ' 003  Menu_Nombre varchar(255) Yes
    Public Property Menu_Nombre() As String
        Get
            Return _Menu_Nombre
        End Get
        Set(ByVal Value As String)
            _Menu_Nombre = Value
        End Set
    End Property
    ' 004  Opcion_Id int(11) Yes
    Public Property Opcion_Id() As Integer
        Get
            Return _Opcion_Id
        End Get
        Set(ByVal Value As Integer)
            _Opcion_Id = Value
        End Set
    End Property
    ' 005  Nombre varchar(255) Yes
    Public Property Nombre() As String
        Get
            Return _Nombre
        End Get
        Set(ByVal Value As String)
            _Nombre = Value
        End Set
    End Property
    ' 006  Url varchar(500) Yes
    Public Property Url() As String
        Get
            Return _Url
        End Get
        Set(ByVal Value As String)
            _Url = Value
        End Set
    End Property
    ' 007  Imagen varchar(20) Yes
    Public Property Imagen() As String
        Get
            Return _Imagen
        End Get
        Set(ByVal Value As String)
            _Imagen = Value
        End Set
    End Property
    ' 008  Validar bit(1) Yes
    Public Property Validar() As Boolean
        Get
            Return _Validar
        End Get
        Set(ByVal Value As Boolean)
            _Validar = Value
        End Set
    End Property
    ' 008b  DobleFactor bit(1) Yes
    Public Property DobleFactor() As Boolean
        Get
            Return _DobleFactor
        End Get
        Set(ByVal Value As Boolean)
            _DobleFactor = Value
        End Set
    End Property

    ''' <summary>
    ''' Resets ids to 0, strings to empty rather than Nothing, and both flags to False.
    ''' </summary>
    Public Sub Initialize()
        _Modulo_Id = 0
        _Menu_Id = 0
        _Menu_Nombre = ""
        _Opcion_Id = 0
        _Nombre = ""
        _Url = ""
        _Imagen = ""
        _Validar = False
        _DobleFactor = False
    End Sub
End Class
End Namespace
