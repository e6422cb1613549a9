Imports WELVAVEX.AccesoDatos
Namespace WELVAVEX.AccesoTablas
''' <summary>
''' Holds one system module: id and name, a version in four integer parts Major, Minor, Release and
''' Build, Versiones_Atras, the assembly name and a demo flag.
''' </summary>
Public Class TRegSegModulo
    'MODULOS DEL SISTEMA

    'Campos de la tabla

    '001  Modulo_Id int(11) Yes
    '002  Nombre varchar(50) Yes
    '003  Major int(11) Yes
    '004  Minor int(11) Yes
    '005  Release int(11) Yes
    '006  Build int(11) Yes
    '007  Versiones_Atras int(11) Yes
    '008  AssemblyName varchar(255) Yes
    '009  Fec_Actualizacion datetime Yes

    Private _Modulo_Id As Integer
    Private _Nombre As String
    ''' <summary>
    ''' Version parts are plain integers with no range check. A negative value is stored as given.
    ''' </summary>
    Private _Major As Integer
    Private _Minor As Integer
    Private _Release As Integer
    Private _Build As Integer
    Private _Versiones_Atras As Integer
    Private _AssemblyName As String
    ''' <summary>
    ''' Modulo_Demo is not in the column list above, yet Initialize resets it with the rest.
    ''' </summary>
    Private _Modulo_Demo As Boolean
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
    ' 002  Nombre varchar(50) Yes
    Public Property Nombre() As String
        Get
            Return _Nombre
        End Get
        Set(ByVal Value As String)
            _Nombre = Value
        End Set
    End Property
    ' 003  Major int(11) Yes
    Public Property Major() As Integer
        Get
            Return _Major
        End Get
        Set(ByVal Value As Integer)
            _Major = Value
        End Set
    End Property
    ' 004  Minor int(11) Yes
    Public Property Minor() As Integer
        Get
            Return _Minor
        End Get
        Set(ByVal Value As Integer)
            _Minor = Value
        End Set
    End Property
    ' 005  Release int(11) Yes
    Public Property Release() As Integer
        Get
            Return _Release
        End Get
        Set(ByVal Value As Integer)
            _Release = Value
        End Set
    End Property
    ' 006  Build int(11) Yes
    Public Property Build() As Integer
        Get
            Return _Build
        End Get
        Set(ByVal Value As Integer)
            _Build = Value
        End Set
    End Property
    ' 007  Versiones_Atras int(11) Yes
    Public Property Versiones_Atras() As Integer
        Get
            Return _Versiones_Atras
        End Get
        Set(ByVal Value As Integer)
            _Versiones_Atras = Value
        End Set
    End Property
    ' 008  AssemblyName varchar(255) Yes
    Public Property AssemblyName() As String
        Get
            Return _AssemblyName
        End Get
        Set(ByVal Value As String)
            _AssemblyName = Value
        End Set
    End Property
    ' 008 Modulo_Demo bit(1) Yes
    Public Property Modulo_Demo() As Boolean
        Get
            Return _Modulo_Demo
        End Get
        Set(ByVal Value As Boolean)
            _Modulo_Demo = Value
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
    ''' Resets numbers to 0, strings to empty, Modulo_Demo to False and the date to 1 January 1900.
    ''' </summary>
    Public Sub Initialize()
        _Modulo_Id = 0
        _Nombre = ""
        _Major = 0
        _Minor = 0
        _Release = 0
        _Build = 0
        _Versiones_Atras = 0
        _AssemblyName = ""
        _Modulo_Demo = False
        ' The string is converted to DateTime at run time on assignment, which compiles only with
        ' Option Strict Off.
        _Fec_Actualizacion = "1900/01/01"
    End Sub
End Class
End Namespace
