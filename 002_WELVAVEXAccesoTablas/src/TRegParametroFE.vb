' Groups settings into one mutable object: a resolution date held as text, invoice text, paths for
' XML validation and certificates, the two Hacienda URLs, a client id, several counts and limits,
' and notification email addresses. Unlike the other records here it has no Initialize method. A
' new instance therefore starts with every String at Nothing and every Integer at 0 until a caller
' assigns them. No property parses or validates its value, so any checks fall to the code that
' fills or reads the object.
Namespace WELVAVEX.AccesoTablas
Public Class TRegParametroFE

    ''' <summary>
    ''' Kept as a String, not a Date, so setting it does no date parsing or format check.
    ''' </summary>
    Private _FechaResolucion As String
    Public Property FechaResolucion() As String
        Get
            Return _FechaResolucion
        End Get
        Set(value As String)
            _FechaResolucion = value
        End Set
    End Property

    Private _TextoFactura As String

    Public Property TextoFactura() As String
        Get
            Return _TextoFactura
        End Get
        Set(value As String)
            _TextoFactura = value
        End Set
    End Property

    ''' <summary>
    ''' Paths are stored as given; nothing here checks that they exist or are well formed.
    ''' </summary>
    Private _RutaValidarXML As String
    Public Property RutaValidarXML() As String
        Get
            Return _RutaValidarXML
        End Get
        Set(value As String)
            _RutaValidarXML = value
        End Set
    End Property

    Private _RutaCertificados As String
    Public Property RutaCertificados() As String
        Get
            Return _RutaCertificados
        End Get
        Set(value As String)
            _RutaCertificados = value
        End Set
    End Property

    ''' <summary>
    ''' Stored as plain text with no URL parsing; an instance that never had it assigned returns
    ''' Nothing.
    ''' </summary>
    Private _UrlAPIHacienda As String
    Public Property UrlAPIHacienda() As String
        Get
            Return _UrlAPIHacienda
        End Get
        Set(value As String)
            _UrlAPIHacienda = value
        End Set
    End Property
    Private _UrlTokenHacienda As String
    Public Property UrlTokenHacienda() As String
        Get
            Return _UrlTokenHacienda
        End Get
        Set(value As String)
            _UrlTokenHacienda = value
        End Set
    End Property
    Private _ClienteId As String
    Public Property ClienteId() As String
        Get
            Return _ClienteId
        End Get
        Set(value As String)
            _ClienteId = value
        End Set
    End Property
    ''' <summary>
    ''' An Integer count with no range check, so zero or a negative number is stored as is.
    ''' </summary>
    Private _CantidadDiasEnvioFE As Integer
    Public Property CantidadDiasEnvioFE() As Integer
        Get
            Return _CantidadDiasEnvioFE
        End Get
        Set(value As Integer)
            _CantidadDiasEnvioFE = value
        End Set
    End Property
    ''' <summary>
    ''' Held as an Integer rather than a Boolean, so any value, not only 0 or 1, can be stored; the
    ''' caller decides how non-zero values are read.
    ''' </summary>
    Private _UsaFE As Integer
    Public Property UsaFE() As Integer
        Get
            Return _UsaFE
        End Get
        Set(value As Integer)
            _UsaFE = value
        End Set
    End Property
    ''' <summary>
    ''' Another unchecked Integer limit; it reads 0 when never set.
    ''' </summary>
    Private _HorasMaximasRespuestaHacienda As Integer
    Public Property HorasMaximasRespuestaHacienda() As Integer
        Get
            Return _HorasMaximasRespuestaHacienda
        End Get
        Set(value As Integer)
            _HorasMaximasRespuestaHacienda = value
        End Set
    End Property

    ''' <summary>
    ''' Email addresses are plain strings with no format check, and either of the two may stay
    ''' Nothing.
    ''' </summary>
    Private _Email1NotificacionProblema As String
    Public Property Email1NotificacionProblema() As String
        Get
            Return _Email1NotificacionProblema
        End Get
        Set(value As String)
            _Email1NotificacionProblema = value
        End Set
    End Property
    Private _Email2NotificacionProblema As String
    Public Property Email2NotificacionProblema() As String
        Get
            Return _Email2NotificacionProblema
        End Get
        Set(value As String)
            _Email2NotificacionProblema = value
        End Set
    End Property

    Private _EmailNotificacionRechazo As String
    Public Property EmailNotificacionRechazo() As String
        Get
            Return _EmailNotificacionRechazo
        End Get
        Set(value As String)
            _EmailNotificacionRechazo = value
        End Set
    End Property

    ''' <summary>
    ''' An Integer id that is not looked up here; it reads 0 when never assigned.
    ''' </summary>
    Private _IdRelacionMachoteCorreos As Integer
    Public Property IdRelacionMachoteCorreos() As Integer
        Get
            Return _IdRelacionMachoteCorreos
        End Get
        Set(value As Integer)
            _IdRelacionMachoteCorreos = value
        End Set
    End Property
    ''' <summary>
    ''' An upper bound stored without validation; an unassigned instance reports 0.
    ''' </summary>
    Private _IntentosMaximosEnvioHacienda As Integer
    Public Property IntentosMaximosEnvioHacienda() As Integer
        Get
            Return _IntentosMaximosEnvioHacienda
        End Get
        Set(value As Integer)
            _IntentosMaximosEnvioHacienda = value
        End Set
    End Property

End Class
End Namespace
