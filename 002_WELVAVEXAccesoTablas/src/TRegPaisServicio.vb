' Holds one country's service settings: id, name, code, a coordinates string, a default latitude
' and longitude, a last-update date and a map key. Unlike the other records here it has no
' Initialize method. Its strings and its date get their defaults from field initializers, which
' run on every construction.
Imports System

Namespace WELVAVEX.AccesoTablas
Public Class TRegPaisServicio
    Private _Pais_Id As Integer
    Private _Pais_Nombre As String = ""
    Private _Pais_Codigo As String = ""
    Private _Pais_Coordenadas As String = ""
    ''' <summary>
    ''' Default coordinates are Decimal, while TRegExp_Ubicacion_Util stores coordinates as Double.
    ''' Decimal widens to Double implicitly, but going the other way needs an explicit conversion
    ''' such as CDec.
    ''' </summary>
    Private _Pais_Latitud_Default As Decimal
    Private _Pais_Longitud_Default As Decimal
    ''' <summary>
    ''' CDate with the ISO form 1900-01-01 gives 1 January 1900, the same date the other records
    ''' reach through Initialize. Pais_Id and the two Decimal fields keep their type default of 0.
    ''' </summary>
    Private _Fecha_Ult_Actualizacion As Date = CDate("1900-01-01")
    Private _Google_Maps_Key As String = ""

    Public Property Pais_Id() As Integer
        Get
            Return _Pais_Id
        End Get
        Set(ByVal Value As Integer)
            _Pais_Id = Value
        End Set
    End Property

    Public Property Pais_Nombre() As String
        Get
            Return _Pais_Nombre
        End Get
        Set(ByVal Value As String)
            _Pais_Nombre = Value
        End Set
    End Property

    Public Property Pais_Codigo() As String
        Get
            Return _Pais_Codigo
        End Get
        Set(ByVal Value As String)
            _Pais_Codigo = Value
        End Set
    End Property

    Public Property Pais_Coordenadas() As String
        Get
            Return _Pais_Coordenadas
        End Get
        Set(ByVal Value As String)
            _Pais_Coordenadas = Value
        End Set
    End Property

    Public Property Pais_Latitud_Default() As Decimal
        Get
            Return _Pais_Latitud_Default
        End Get
        Set(ByVal Value As Decimal)
            _Pais_Latitud_Default = Value
        End Set
    End Property

    Public Property Pais_Longitud_Default() As Decimal
        Get
            Return _Pais_Longitud_Default
        End Get
        Set(ByVal Value As Decimal)
            _Pais_Longitud_Default = Value
        End Set
    End Property
    Public Property Fecha_Ult_Actualizacion() As Date
        Get
            Return _Fecha_Ult_Actualizacion
        End Get
        Set(ByVal Value As Date)
            _Fecha_Ult_Actualizacion = Value
        End Set
    End Property
    Public Property Google_Maps_Key() As String
        Get
            Return _Google_Maps_Key
        End Get
        Set(ByVal Value As String)
            _Google_Maps_Key = Value
        End Set
    End Property
End Class
End Namespace
