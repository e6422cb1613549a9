' Holds one location request: a request id, company and CC_Id ids, a location id and a detail id,
' whether and when it was applied, who requested it and when, a starting and a final
' latitude/longitude pair, and a contact type and value. Every property is a direct field read or
' write. Initialize resets the record, putting 1900-01-01 in both dates and 0.0 in all four
' coordinates.
Imports System
Namespace WELVAVEX.AccesoTablas
Public Class TRegExp_Ubicacion_Util

    Private _Loc_Solicitud_Id As String
    Private _Emp_Id As Integer
    Private _CC_Id As Integer
    Private _Ubicacion_Id As String
    ''' <summary>
    ''' This id is Long, so detail ids above 2,147,483,647 fit, unlike the Integer ids beside it.
    ''' </summary>
    Private _Detalle_Id As Long
    ''' <summary>
    ''' Aplicada and Fecha_Aplicada are separate fields, and setting one does not change the other,
    ''' so callers must update both together.
    ''' </summary>
    Private _Aplicada As Boolean
    Private _Fecha_Aplicada As Date
    Private _Usuario_Id_Solicita As Integer
    Private _Fecha_Solicitud As Date
    ''' <summary>
    ''' Coordinates are kept as two Double pairs, initial and final. Nothing here checks ranges such
    ''' as -90 to 90 for latitude or -180 to 180 for longitude.
    ''' </summary>
    Private _Latitud_Inicial As Double
    Private _Longitud_Inicial As Double
    Private _Latitud_Final As Double
    Private _Longitud_Final As Double
    Private _Loc_Tipo_Contacto As String
    Private _Loc_Contacto As String


    Public Property Loc_Solicitud_Id() As String
        Get
            Return _Loc_Solicitud_Id
        End Get
        Set(value As String)
            _Loc_Solicitud_Id = value
        End Set
    End Property


    Public Property Emp_Id() As Integer
        Get
            Return _Emp_Id
        End Get
        Set(value As Integer)
            _Emp_Id = value
        End Set
    End Property


    Public Property CC_Id() As Integer
        Get
            Return _CC_Id
        End Get
        Set(value As Integer)
            _CC_Id = value
        End Set
    End Property


    Public Property Ubicacion_Id() As String
        Get
            Return _Ubicacion_Id
        End Get
        Set(value As String)
            _Ubicacion_Id = value
        End Set
    End Property


    Public Property Detalle_Id() As Long
        Get
            Return _Detalle_Id
        End Get
        Set(value As Long)
            _Detalle_Id = value
        End Set
    End Property


    Public Property Aplicada() As Boolean
        Get
            Return _Aplicada
        End Get
        Set(value As Boolean)
            _Aplicada = value
        End Set
    End Property


    Public Property Fecha_Aplicada() As Date
        Get
            Return _Fecha_Aplicada
        End Get
        Set(value As Date)
            _Fecha_Aplicada = value
        End Set
    End Property


    Public Property Usuario_Id_Solicita() As Integer
        Get
            Return _Usuario_Id_Solicita
        End Get
        Set(value As Integer)
            _Usuario_Id_Solicita = value
        End Set
    End Property


    Public Property Fecha_Solicitud() As Date
        Get
            Return _Fecha_Solicitud
        End Get
        Set(value As Date)
            _Fecha_Solicitud = value
        End Set
    End Property


    Public Property Latitud_Inicial() As Double
        Get
            Return _Latitud_Inicial
        End Get
        Set(value As Double)
            _Latitud_Inicial = value
        End Set
    End Property


    Public Property Longitud_Inicial() As Double
        Get
            Return _Longitud_Inicial
        End Get
        Set(value As Double)
            _Longitud_Inicial = value
        End Set
    End Property


    Public Property Latitud_Final() As Double
        Get
            Return _Latitud_Final
        End Get
        Set(value As Double)
            _Latitud_Final = value
        End Set
    End Property


    Public Property Longitud_Final() As Double
        Get
            Return _Longitud_Final
        End Get
        Set(value As Double)
            _Longitud_Final = value
        End Set
    End Property


    Public Property Loc_Tipo_Contacto() As String
        Get
            Return _Loc_Tipo_Contacto
        End Get
        Set(value As String)
            _Loc_Tipo_Contacto = value
        End Set
    End Property


    Public Property Loc_Contacto() As String
        Get
            Return _Loc_Contacto
        End Get
        Set(value As String)
            _Loc_Contacto = value
        End Set
    End Property


    Public Sub Initialize()
        _Loc_Solicitud_Id = ""
        _Emp_Id = 0
        _CC_Id = 0
        _Ubicacion_Id = ""
        _Detalle_Id = 0
        _Aplicada = False
        ' The string literal becomes a Date through VB's implicit conversion, which needs Option
        ' Strict Off. It yields 1 January 1900, the same value the other records in this namespace
        ' use.
        _Fecha_Aplicada = ("1900/01/01")
        _Usuario_Id_Solicita = 0
        _Fecha_Solicitud = ("1900/01/01")
        ' The point 0.0, 0.0 is itself a real place, where the equator meets the prime meridian.
        ' After Initialize, a zero coordinate cannot be told apart by its value alone from a real
        ' reading there.
        _Latitud_Inicial = 0.0
        _Longitud_Inicial = 0.0
        _Latitud_Final = 0.0
        _Longitud_Final = 0.0
        _Loc_Tipo_Contacto = ""
        _Loc_Contacto = ""

    End Sub
End Class
End Namespace
