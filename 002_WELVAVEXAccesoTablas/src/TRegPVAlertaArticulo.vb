' Holds one row linking an alert to an article, keyed by its own Id together with Alerta_Id and
' the text Articulo_Id. It also carries the article name and the alert's name, dates and active
' state next to that link. Every property simply stores and returns its field, and Initialize
' resets only the ids and the update date.
Imports WELVAVEX.AccesoDatos

Namespace WELVAVEX.AccesoTablas
''' <summary>
''' Control de los registros de la tabla PVAlertaArticulo
''' </summary>
Public Class TRegPVAlertaArticulo
    '-------------------------------------------- VARIABLES PRIVADAS
    Private _Id As Integer
    Private _Alerta_Id As Integer
    Private _Articulo_Id As String
    Private _Articulo_Nombre As String
    Private _Alerta_Nombre As String
    Private _Alerta_FechaInicio As DateTime
    Private _Alerta_FechaFinal As DateTime
    ''' <summary>
    ''' Alerta_Activa is a String, unlike the Boolean Activa of the alert record, so callers have to
    ''' compare or convert its text rather than test it as a flag.
    ''' </summary>
    Private _Alerta_Activa As String
    Private _Fecha_Actualizacion As DateTime
    '-------------------------------------------- PROPIEDADES PUBLICAS
    Public Property Id() As Integer
        Get
            Return _Id
        End Get
        Set(ByVal Value As Integer)
            _Id = Value
        End Set
    End Property
    Public Property Alerta_Id() As Integer
        Get
            Return _Alerta_Id
        End Get
        Set(ByVal Value As Integer)
            _Alerta_Id = Value
        End Set
    End Property
    Public Property Articulo_Id() As String
        Get
            Return _Articulo_Id
        End Get
        Set(Value As String)
            _Articulo_Id = Value
        End Set
    End Property
    Public Property Alerta_Nombre() As String
        Get
            Return _Alerta_Nombre
        End Get
        Set(Value As String)
            _Alerta_Nombre = Value
        End Set
    End Property
    Public Property Articulo_Nombre() As String
        Get
            Return _Articulo_Nombre
        End Get
        Set(Value As String)
            _Articulo_Nombre = Value
        End Set
    End Property
    Public Property Fecha_Actualizacion() As DateTime
        Get
            Return _Fecha_Actualizacion
        End Get
        Set(Value As DateTime)
            _Fecha_Actualizacion = Value
        End Set
    End Property

    Public Property Alerta_FechaInicio() As Date
        Get
            Return _Alerta_FechaInicio
        End Get
        Set(value As Date)
            _Alerta_FechaInicio = value
        End Set
    End Property

    Public Property Alerta_FechaFinal() As Date
        Get
            Return _Alerta_FechaFinal
        End Get
        Set(value As Date)
            _Alerta_FechaFinal = value
        End Set
    End Property

    Public Property Alerta_Activa() As String
        Get
            Return _Alerta_Activa
        End Get
        Set(value As String)
            _Alerta_Activa = value
        End Set
    End Property

    '-------------------------------------------- METODOS PUBLICOS
    Public Sub Initialize()
        ' Only these four fields are reset. Articulo_Nombre, Alerta_Nombre, Alerta_Activa and the
        ' two alert dates keep whatever was set before, so a reused instance can carry earlier
        ' values; on a fresh instance those strings are Nothing and those dates are Date.MinValue
        ' until they are assigned.
        _Id = 0
        _Alerta_Id = 0
        _Articulo_Id = ""
        ' The same CType string-to-date conversion as in the alert record gives 1 January 1900.
        _Fecha_Actualizacion = CType("1900/01/01", DateTime)
    End Sub
End Class
End Namespace
