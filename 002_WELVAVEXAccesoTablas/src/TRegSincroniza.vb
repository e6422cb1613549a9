' Carries one Sincroniza record: company, sucursal and group, a type, an id, a date, three path
' strings, a state, an update date, and a DataSet of detail with an UltimoDetalle flag. The
' properties only read and write fields. Initialize gives defaults that differ from the usual zero
' for Suc_Id and Grupo, and it creates Detalle as an empty DataSet.
Imports System.Data.SqlClient

Namespace WELVAVEX.AccesoTablas
Public Class TRegSincroniza

    Private _Emp_Id As Integer      ''int Not NULL,
    Private _Tipo As String      ''varchar(3) Not NULL,
    Private _Sinc_Id As Long      ''bigint Not NULL,
    Private _Fecha As Date      ''datetime Not NULL,
    ''' <summary>
    ''' Estructura_Ruta, Registros_Ruta and Usuarios_Ruta are stored as given. Nothing here checks
    ''' that they name existing paths or fit the 150 characters noted.
    ''' </summary>
    Private _Estructura_Ruta As String      ''varchar(150) Not NULL,
    Private _Registros_Ruta As String      ''varchar(150) Not NULL,
    Private _Usuarios_Ruta As String      ''varchar(150) Not NULL,
    Private _Estado As String     ''varchar(2) Not NULL,
    ''' <summary>
    ''' Held by reference, so the Detalle property returns and stores the same DataSet object.
    ''' </summary>
    Private _Detalle As DataSet
    Private _Suc_Id As Integer      ''int Not NULL
    Private _Grupo As Integer
    ''' <summary>
    ''' _UltimoDetalle is set only through its property and Initialize. Nothing here derives it from
    ''' Detalle.
    ''' </summary>
    Private _UltimoDetalle As Boolean
    Private _Fec_Actualizacion As Date      ''datetime Not NULL,

    Public Property Emp_Id() As Integer  'int
        Get
            Emp_Id = _Emp_Id
        End Get
        Set(ByVal value As Integer)
            _Emp_Id = value
        End Set
    End Property
    Public Property Suc_Id() As Integer  'int
        Get
            Suc_Id = _Suc_Id
        End Get
        Set(ByVal value As Integer)
            _Suc_Id = value
        End Set
    End Property
    Public Property Grupo As Integer
        Get
            Return _Grupo
        End Get
        Set(value As Integer)
            _Grupo = value
        End Set
    End Property
    Public Property Tipo() As String     'varchar(3)
        Get
            Tipo = _Tipo
        End Get
        Set(ByVal value As String)
            _Tipo = value
        End Set
    End Property
    Public Property Sinc_Id() As Long     'bigint
        Get
            Sinc_Id = _Sinc_Id
        End Get
        Set(ByVal value As Long)
            _Sinc_Id = value
        End Set
    End Property
    Public Property Fecha() As Date      'datetime
        Get
            Fecha = _Fecha
        End Get
        Set(ByVal value As Date)
            _Fecha = value
        End Set
    End Property

    Public Property Estructura_Ruta() As String     'varchar(150)
        Get
            Estructura_Ruta = _Estructura_Ruta
        End Get
        Set(ByVal value As String)
            _Estructura_Ruta = value
        End Set
    End Property
    Public Property Registros_Ruta() As String     'varchar(150)
        Get
            Registros_Ruta = _Registros_Ruta
        End Get
        Set(ByVal value As String)
            _Registros_Ruta = value
        End Set
    End Property
    Public Property Usuarios_Ruta() As String     'varchar(150)
        Get
            Usuarios_Ruta = _Usuarios_Ruta
        End Get
        Set(ByVal value As String)
            _Usuarios_Ruta = value
        End Set
    End Property
    Public Property Estado() As String     'varchar(2)
        Get
            Estado = _Estado
        End Get
        Set(ByVal value As String)
            _Estado = value
        End Set
    End Property

    Public Property Detalle As DataSet
        Get
            Return _Detalle
        End Get
        Set(value As DataSet)
            _Detalle = value
        End Set
    End Property
    Public Property UltimoDetalle As Boolean
        Get
            Return _UltimoDetalle
        End Get
        Set(value As Boolean)
            _UltimoDetalle = value
        End Set
    End Property
    Public Property Fec_Actualizacion() As Date      'datetime
        Get
            Fec_Actualizacion = _Fec_Actualizacion
        End Get
        Set(ByVal value As Date)
            _Fec_Actualizacion = value
        End Set
    End Property

    ''' <summary>
    ''' Suc_Id starts at -1 and Grupo at 1. A test for Suc_Id = 0 therefore does not match a freshly
    ''' reset record. Detalle starts as a new empty DataSet, not Nothing, and UltimoDetalle starts
    ''' False.
    ''' </summary>
    Public Sub Initialize()
        _Emp_Id = 0
        _Tipo = ""
        _Sinc_Id = 0
        _Suc_Id = -1
        _Grupo = 1
        ' The string is converted to a Date at run time, which needs Option Strict Off, and yields
        ' 1 January 1900.
        _Fecha = "1900/01/01"
        _Estructura_Ruta = ""
        _Registros_Ruta = ""
        _Usuarios_Ruta = ""
        _Estado = ""
        _Detalle = New DataSet
        _UltimoDetalle = False
        _Fec_Actualizacion = "1900/01/01"
    End Sub
End Class
End Namespace
