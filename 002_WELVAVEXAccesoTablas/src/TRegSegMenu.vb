Imports WELVAVEX.AccesoDatos
Namespace WELVAVEX.AccesoTablas
''' <summary>
''' Holds the column values of one row of the menu master table. It neither reads nor writes the
''' database itself.
''' </summary>
Public Class TRegSegMenu
    'Tabla de maestro de menu

    'Campos de la tabla

    '001  Modulo_Id int(11) Yes
    '002  Menu_Id int(11) Yes
    '003  Padre int(11) Yes
    '004  Posicion int(2) Yes
    '005  Nombre varchar(255) Yes
    '006  Nombre_Corto varchar(255) Yes
    '007  Url varchar(500) Yes
    '008  Url_Busqueda varchar(500) Yes
    '009  Imagen varchar(20) Yes
    '010  Orden int(11) Yes
    '011  Url_Detalle varchar(500) Yes
    '012  ValidarDetalle bit(1) Yes
    '012b Fec_Actualizacion datetime Yes

    Private _Modulo_Id As Integer
    Private _Menu_Id As Integer
    Private _Padre As Integer
    ''' <summary>
    ''' Posicion is listed as int(2) but held as a full Integer, so no width or range is checked
    ''' here.
    ''' </summary>
    Private _Posicion As Integer
    Private _Nombre As String
    Private _Nombre_Corto As String
    ''' <summary>
    ''' Url, Url_Busqueda and Url_Detalle are stored as given. Their 500-character widths are not
    ''' checked by the setters.
    ''' </summary>
    Private _Url As String
    Private _Url_Busqueda As String
    Private _Imagen As String
    Private _Orden As Integer
    Private _Url_Detalle As String
    ''' <summary>
    ''' ValidarDetalle is a bit column held as Boolean. Its property is named Validar_Detalle, with
    ''' an underscore the column name lacks.
    ''' </summary>
    Private _ValidarDetalle As Boolean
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
    ' 003  Padre int(11) Yes
    Public Property Padre() As Integer
        Get
            Return _Padre
        End Get
        Set(ByVal Value As Integer)
            _Padre = Value
        End Set
    End Property
    ' 004  Posicion int(2) Yes
    Public Property Posicion() As Integer
        Get
            Return _Posicion
        End Get
        Set(ByVal Value As Integer)
            _Posicion = Value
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
    ' 006  Nombre_Corto varchar(255) Yes
    Public Property Nombre_Corto() As String
        Get
            Return _Nombre_Corto
        End Get
        Set(ByVal Value As String)
            _Nombre_Corto = Value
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
    ' 008  Url_Busqueda varchar(500) Yes
    Public Property Url_Busqueda() As String
        Get
            Return _Url_Busqueda
        End Get
        Set(ByVal Value As String)
            _Url_Busqueda = Value
        End Set
    End Property
    ' 009  Imagen varchar(20) Yes
    Public Property Imagen() As String
        Get
            Return _Imagen
        End Get
        Set(ByVal Value As String)
            _Imagen = Value
        End Set
    End Property
    ' 010  Orden int(11) Yes
    Public Property Orden() As Integer
        Get
            Return _Orden
        End Get
        Set(ByVal Value As Integer)
            _Orden = Value
        End Set
    End Property
    ' 011  Url_Detalle varchar(500) Yes
    Public Property Url_Detalle() As String
        Get
            Return _Url_Detalle
        End Get
        Set(ByVal Value As String)
            _Url_Detalle = Value
        End Set
    End Property
    ' 012  ValidarDetalle bit(1) Yes
    Public Property Validar_Detalle() As Boolean
        Get
            Return _ValidarDetalle
        End Get
        Set(ByVal Value As Boolean)
            _ValidarDetalle = Value
        End Set
    End Property

    ' 012b Fec_Actualizacion datetime Yes
    Public Property Fec_Actualizacion() As DateTime
        Get
            Return _Fec_Actualizacion
        End Get
        Set(ByVal Value As DateTime)
            _Fec_Actualizacion = Value
        End Set
    End Property

    ''' <summary>
    ''' Resets numbers to 0, strings to empty, the flag to False and the date to 1 January 1900,
    ''' giving a blank record before fields are filled.
    ''' </summary>
    Public Sub Initialize()
        _Modulo_Id = 0
        _Menu_Id = 0
        _Padre = 0
        _Posicion = 0
        _Nombre = ""
        _Nombre_Corto = ""
        _Url = ""
        _Url_Busqueda = ""
        _Imagen = ""
        _Orden = 0
        _Url_Detalle = ""
        _ValidarDetalle = False
        ' The string is converted to DateTime at run time on assignment. This compiles only with
        ' Option Strict Off.
        _Fec_Actualizacion = "1900/01/01"
    End Sub
End Class
End Namespace
