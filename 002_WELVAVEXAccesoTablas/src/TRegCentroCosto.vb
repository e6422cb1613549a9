' Carries one CentroCosto record. The private fields mirror table columns, while Cadena, MsgError,
' Cuenta and Usuario_Modifica are extra values held beside them. The properties only read and
' write fields. Initialize resets only the column-backed fields.
Imports System.Data.SqlClient

Namespace WELVAVEX.AccesoTablas
Public Class TRegCentroCosto

    Private _Empresa As Long      ''bigint NOT NULL,
    Private _ID As String      ''varchar(6) NOT NULL,
    Private _Centro_Costo As String      ''varchar(6)NOT NULL,
    Private _Nombre As String      ''varchar(250)NULL,
    ''' <summary>
    ''' Padres and Nivel are stored as given. Nothing here checks that Padres names an existing
    ''' Centro_Costo or that Nivel agrees with it.
    ''' </summary>
    Private _Padres As String      ''varchar(6)NULL,
    Private _Nivel As Long      ''bigint NULL,
    Private _Estado As Long      ''bigint NULL,
    Private _Actualizacion As Date      ''datetime NOT NULL,
    ''' <summary>
    ''' Cadena is a public field, not a property, and Initialize does not touch it, so a reused
    ''' instance keeps the last value assigned.
    ''' </summary>
    Public Cadena As Integer     'temporal

    Public Property Empresa() As Long
        Get
            Empresa = _Empresa
        End Get
        Set(ByVal value As Long)
            _Empresa = value
        End Set
    End Property
    Public Property ID() As String
        Get
            ID = _ID
        End Get
        Set(ByVal value As String)
            _ID = value
        End Set
    End Property
    Public Property Centro_Costo() As String
        Get
            Centro_Costo = _Centro_Costo
        End Get
        Set(ByVal value As String)
            _Centro_Costo = value
        End Set
    End Property
    Public Property Nombre() As String
        Get
            Nombre = _Nombre
        End Get
        Set(ByVal value As String)
            _Nombre = value
        End Set
    End Property
    Public Property Padres() As String
        Get
            Padres = _Padres
        End Get
        Set(ByVal value As String)
            _Padres = value
        End Set
    End Property
    Public Property Nivel() As Long
        Get
            Nivel = _Nivel
        End Get
        Set(ByVal value As Long)
            _Nivel = value
        End Set
    End Property

    Public Property Estado() As Long
        Get
            Estado = _Estado
        End Get
        Set(ByVal value As Long)
            _Estado = value
        End Set
    End Property

    Public Property Actualizacion() As Date
        Get
            Actualizacion = _Actualizacion
        End Get
        Set(ByVal value As Date)
            _Actualizacion = value
        End Set
    End Property

    ''' <summary>
    ''' Error text of the last operation (part 014); it and the fields after it are not columns of
    ''' the table: Cuenta is the account of an account-by-cost-centre lookup.
    ''' </summary>
    Public Property MsgError As String = ""
    Public Property Cuenta As Integer
    Public Property Usuario_Modifica As String = ""

    ''' <summary>
    ''' Resets the eight column-backed fields only. Cadena, MsgError, Cuenta and Usuario_Modifica
    ''' keep whatever they held. For example, an instance reused after a failed operation still
    ''' carries the previous MsgError until the caller clears it.
    ''' </summary>
    Public Sub Initialize()
        _Empresa = 0
        _ID = ""
        _Centro_Costo = ""
        _Nombre = ""
        _Padres = ""
        _Nivel = 0
        _Estado = 0
        ' The string is converted to a Date at run time, which requires Option Strict Off, and
        ' gives 1 January 1900.
        _Actualizacion = "1900/01/01"
    End Sub
End Class
End Namespace
