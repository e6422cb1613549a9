' Holds one location record. It carries company, location and address ids, a name, four level ids,
' locality, locality number, neighbourhood, side, directions and observations. It also carries a
' member id, a company name, a postal code, a phone, a main-location flag, and latitude and
' longitude. All properties are plain public get/set pairs, so values pass through unchanged.
' Initialize, the only method, sets numbers to 0, text to empty strings and the flag to False.
Imports System.Data.SqlClient
Namespace WELVAVEX.AccesoTablas
Public Class TRegUbicacion_PL

#Region "Variables Locales"

    Private _Emp_id As Integer
    Private _Ubicacion_Id As Integer
    ''' <summary>
    ''' An Integer separate from Ubicacion_Id. The two ids are independent, and setting one never
    ''' changes the other.
    ''' </summary>
    Private _Ubicacion_Direccion_Id As Integer
    Private _Ubicacion_Nombre As String
    ''' <summary>
    ''' The four level ids are separate Integers, not a list. None is checked against the level
    ''' above it.
    ''' </summary>
    Private _Nivel1_Id As Integer
    Private _Nivel2_Id As Integer
    Private _Nivel3_Id As Integer
    Private _Nivel4_Id As Integer
    Private _Ubicacion_Localidad As String
    ''' <summary>
    ''' Kept as a string rather than a number, so leading zeros survive and non-digit text is
    ''' accepted.
    ''' </summary>
    Private _Ubicacion_Num_Localidad As String
    Private _Ubicacion_Barrio As String
    Private _Ubicacion_Lado As String
    ''' <summary>
    ''' Free-text field. No length limit is applied here, so any limit has to be handled wherever
    ''' the record is stored.
    ''' </summary>
    Private _Ubicacion_Senas As String
    Private _Ubicacion_Observaciones As String
    ''' <summary>
    ''' A Long, matching the member id type in TRegSocioFrecuenteXTarjeta and the Id in
    ''' TRegSocioLealtad.
    ''' </summary>
    Private _Socio_Id As Long
    Private _Ubicacion_Compania As String
    ''' <summary>
    ''' Postal code and phone are strings, so formatting characters and leading zeros are kept
    ''' exactly.
    ''' </summary>
    Private _Ubicacion_Codigo_Postal As String
    ''' <summary>
    ''' Main-location flag. Nothing here prevents two locations of the same member from both being
    ''' True.
    ''' </summary>
    Private _Ubicacion_Principal As Boolean
    Private _Ubicacion_Telefono As String
    ''' <summary>
    ''' Coordinates are Decimal with no range check, so a latitude outside -90 to 90 is stored as
    ''' given.
    ''' </summary>
    Private _Latitud As Decimal
    Private _Longitud As Decimal

#End Region

#Region "Propiedades"


    ''' <summary>
    ''' Properties carry no access modifier, so they are Public, and none validates its input.
    ''' </summary>
    Property Emp_id() As Integer
        Get
            Return _Emp_id
        End Get
        Set(ByVal value As Integer)
            _Emp_id = value
        End Set
    End Property

    Property Ubicacion_Direccion_Id() As Integer
        Get
            Return _Ubicacion_Direccion_Id
        End Get
        Set(ByVal value As Integer)
            _Ubicacion_Direccion_Id = value
        End Set
    End Property

    Property Ubicacion_Id() As Integer
        Get
            Return _Ubicacion_Id
        End Get
        Set(ByVal value As Integer)
            _Ubicacion_Id = value
        End Set
    End Property


    Property Ubicacion_Nombre() As String
        Get
            Return _Ubicacion_Nombre
        End Get
        Set(ByVal value As String)
            _Ubicacion_Nombre = value
        End Set
    End Property

    Property Nivel1_Id() As Integer
        Get
            Return _Nivel1_Id
        End Get
        Set(ByVal value As Integer)
            _Nivel1_Id = value
        End Set
    End Property

    Property Nivel2_Id() As Integer
        Get
            Return _Nivel2_Id
        End Get
        Set(ByVal value As Integer)
            _Nivel2_Id = value
        End Set
    End Property

    Property Nivel3_Id() As Integer
        Get
            Return _Nivel3_Id
        End Get
        Set(ByVal value As Integer)
            _Nivel3_Id = value
        End Set
    End Property

    Property Nivel4_Id() As Integer
        Get
            Return _Nivel4_Id
        End Get
        Set(ByVal value As Integer)
            _Nivel4_Id = value
        End Set
    End Property

    Property Ubicacion_Localidad() As String
        Get
            Return _Ubicacion_Localidad
        End Get
        Set(ByVal value As String)
            _Ubicacion_Localidad = value
        End Set
    End Property

    Property Ubicacion_Num_Localidad() As String
        Get
            Return _Ubicacion_Num_Localidad
        End Get
        Set(ByVal value As String)
            _Ubicacion_Num_Localidad = value
        End Set
    End Property

    Property Ubicacion_Barrio() As String
        Get
            Return _Ubicacion_Barrio
        End Get
        Set(ByVal value As String)
            _Ubicacion_Barrio = value
        End Set
    End Property

    Property Ubicacion_Lado() As String
        Get
            Return _Ubicacion_Lado
        End Get
        Set(ByVal value As String)
            _Ubicacion_Lado = value
        End Set
    End Property

    Property Ubicacion_Senas() As String
        Get
            Return _Ubicacion_Senas
        End Get
        Set(ByVal value As String)
            _Ubicacion_Senas = value
        End Set
    End Property

    Property Ubicacion_Observaciones() As String
        Get
            Return _Ubicacion_Observaciones
        End Get
        Set(ByVal value As String)
            _Ubicacion_Observaciones = value
        End Set
    End Property

    Property Socio_Id() As Long
        Get
            Return _Socio_Id
        End Get
        Set(ByVal value As Long)
            _Socio_Id = value
        End Set
    End Property

    Property Ubicacion_Compania() As String
        Get
            Return _Ubicacion_Compania
        End Get
        Set(ByVal value As String)
            _Ubicacion_Compania = value
        End Set
    End Property

    Property Ubicacion_Codigo_Postal() As String
        Get
            Return _Ubicacion_Codigo_Postal
        End Get
        Set(ByVal value As String)
            _Ubicacion_Codigo_Postal = value
        End Set
    End Property

    Property Ubicacion_Principal() As Boolean
        Get
            Return _Ubicacion_Principal
        End Get
        Set(ByVal value As Boolean)
            _Ubicacion_Principal = value
        End Set
    End Property

    Property Ubicacion_Telefono() As String
        Get
            Return _Ubicacion_Telefono
        End Get
        Set(ByVal value As String)
            _Ubicacion_Telefono = value
        End Set
    End Property

    Property Latitud() As Decimal
        Get
            Return _Latitud
        End Get
        Set(ByVal value As Decimal)
            _Latitud = value
        End Set
    End Property

    Property Longitud() As Decimal
        Get
            Return _Longitud
        End Get
        Set(ByVal value As Decimal)
            _Longitud = value
        End Set
    End Property

#End Region

#Region "Métodos"

    ''' <summary>
    ''' Call this before reusing an instance so no address text or coordinate from a previous
    ''' location remains. Every field is assigned a constant, so the order of the lines does not
    ''' matter.
    ''' </summary>
    Public Sub Initialize()
        _Emp_id = 0
        _Ubicacion_Id = 0
        _Ubicacion_Direccion_Id = 0
        _Ubicacion_Nombre = ""
        _Nivel1_Id = 0
        _Nivel2_Id = 0
        _Nivel3_Id = 0
        _Nivel4_Id = 0
        _Ubicacion_Localidad = ""
        _Ubicacion_Num_Localidad = ""
        _Ubicacion_Barrio = ""
        _Ubicacion_Lado = ""
        _Ubicacion_Senas = ""
        _Ubicacion_Observaciones = ""
        _Socio_Id = 0
        _Ubicacion_Compania = ""
        _Ubicacion_Codigo_Postal = ""
        ' Set to False, so a reset location is not marked as the main one until a caller sets it.
        _Ubicacion_Principal = False
        _Ubicacion_Telefono = ""
        ' Both coordinates go to 0, so a reset record points to latitude 0, longitude 0 rather
        ' than to no position.
        _Latitud = 0
        _Longitud = 0
    End Sub

#End Region

End Class
End Namespace
