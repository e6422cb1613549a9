' Holds one electronic document's data as independent get/set properties. They cover its
' identifiers and references, the document and reply XML, status, timestamps, totals, error and
' retry data, closing data, Sucursal, Caja and MotivoContingencia. Each property copies its value
' into or out of a private backing field with no validation or side effect, so callers may fill
' them in any order. Initialize is the only method. It writes a reset value into every field
' except NumConsecutivo, and it relies on implicit conversion because most String fields receive
' the Integer 0.
Namespace WELVAVEX.AccesoTablas
''' <summary>
''' Electronic invoice record holding its XML, the Hacienda reply XML, status, timestamps and
''' totals. Amounts here are Decimal, unlike the Double amounts in the card authorization and
''' reconciliation records, so moving values between them can round.
''' </summary>
Public Class TRegFacturaFE
    Private _IdFactura As Long
    ''' <summary>
    ''' This is a plain Long pass-through. Since 0 is both its default and its reset value, a 0 here
    ''' does not distinguish a new record from one whose id is 0.
    ''' </summary>
    Public Property IdFactura() As Long
        Get
            Return _IdFactura
        End Get
        Set(value As Long)
            _IdFactura = value
        End Set
    End Property
    ''' <summary>
    ''' IdEmisor is Integer here but Long in TRegEmisor. Issuer ids above 2,147,483,647 do not fit
    ''' into this field.
    ''' </summary>
    Private _IdEmisor As Integer
    Public Property IdEmisor() As Integer
        Get
            Return _IdEmisor
        End Get
        Set(value As Integer)
            _IdEmisor = value
        End Set
    End Property
    Private _IdOrigen As String
    Public Property IdOrigen() As String
        Get
            Return _IdOrigen
        End Get
        Set(value As String)
            _IdOrigen = value
        End Set
    End Property

    Private _TipoDocumento As String
    Public Property TipoDocumento() As String
        Get
            Return _TipoDocumento
        End Get
        Set(value As String)
            _TipoDocumento = value
        End Set
    End Property
    Private _Clave As String
    Public Property Clave() As String
        Get
            Return _Clave
        End Get
        Set(value As String)
            _Clave = value
        End Set
    End Property
    Private _ClaveReferencia As String
    Public Property ClaveReferencia() As String
        Get
            Return _ClaveReferencia
        End Get
        Set(value As String)
            _ClaveReferencia = value
        End Set
    End Property

    Private _NumDocumento As String
    Public Property NumDocumento() As String
        Get
            Return _NumDocumento
        End Get
        Set(value As String)
            _NumDocumento = value
        End Set
    End Property
    ''' <summary>
    ''' Initialize never assigns this field. After a reset it still holds its previous value, or
    ''' Nothing on a new instance, while NumDocumento next to it becomes "0".
    ''' </summary>
    Private _NumConsecutivo As String
    Public Property NumConsecutivo() As String
        Get
            Return _NumConsecutivo
        End Get
        Set(value As String)
            _NumConsecutivo = value
        End Set
    End Property

    Private _Moneda As String
    Public Property Moneda() As String
        Get
            Return _Moneda
        End Get
        Set(value As String)
            _Moneda = value
        End Set
    End Property

    ''' <summary>
    ''' The exchange rate is Decimal, so it keeps exact decimal digits when multiplied against the
    ''' Decimal totals below.
    ''' </summary>
    Private _TipoCambio As Decimal
    Public Property TipoCambio() As Decimal
        Get
            Return _TipoCambio
        End Get
        Set(value As Decimal)
            _TipoCambio = value
        End Set
    End Property

    ''' <summary>
    ''' IdReceptor is Integer, so it holds ids only up to 2,147,483,647.
    ''' </summary>
    Private _IdReceptor As Integer
    Public Property IdReceptor() As Integer
        Get
            Return _IdReceptor
        End Get
        Set(value As Integer)
            _IdReceptor = value
        End Set
    End Property
    Private _CondicionVenta As String
    Public Property CondicionVenta() As String
        Get
            Return _CondicionVenta
        End Get
        Set(value As String)
            _CondicionVenta = value
        End Set
    End Property
    Private _PlazoCredito As String
    Public Property PlazoCredito() As String
        Get
            Return _PlazoCredito
        End Get
        Set(value As String)
            _PlazoCredito = value
        End Set
    End Property

    Private _RazonReferencia As String
    Public Property RazonReferencia() As String
        Get
            Return _RazonReferencia
        End Get
        Set(value As String)
            _RazonReferencia = value
        End Set
    End Property

    ''' <summary>
    ''' The XML is kept as a plain string with no parsing or checking here. After Initialize, both
    ''' this and XmlMensajeHacienda hold the text "0", which is not a well-formed XML document, so a
    ''' parser given a reset record fails.
    ''' </summary>
    Private _Xml As String
    Public Property Xml() As String
        Get
            Return _Xml
        End Get
        Set(value As String)
            _Xml = value
        End Set
    End Property
    Private _XmlMensajeHacienda As String
    Public Property XmlMensajeHacienda() As String
        Get
            Return _XmlMensajeHacienda
        End Get
        Set(value As String)
            _XmlMensajeHacienda = value
        End Set
    End Property
    ''' <summary>
    ''' Estado is an Integer code and EstadoHacienda is a string. They are stored separately and
    ''' nothing here keeps them in step, so a caller updating one decides whether the other changes
    ''' too.
    ''' </summary>
    Private _Estado As Integer
    Public Property Estado() As Integer
        Get
            Return _Estado
        End Get
        Set(value As Integer)
            _Estado = value
        End Set
    End Property
    Private _EstadoHacienda As String
    Public Property EstadoHacienda() As String
        Get
            Return _EstadoHacienda
        End Get
        Set(value As String)
            _EstadoHacienda = value
        End Set
    End Property
    ''' <summary>
    ''' Date is a value type, so none of these timestamps can hold a null. An unset one reads back
    ''' as Date.MinValue whether the instance is new or reset.
    ''' </summary>
    Private _FechaRegistro As Date
    Public Property FechaRegistro() As Date
        Get
            Return _FechaRegistro
        End Get
        Set(value As Date)
            _FechaRegistro = value
        End Set
    End Property
    Private _FechaImpresion As Date
    Public Property FechaImpresion() As Date
        Get
            Return _FechaImpresion
        End Get
        Set(value As Date)
            _FechaImpresion = value
        End Set
    End Property

    Private _FechaConversion As Date
    Public Property FechaConversion() As Date
        Get
            Return _FechaConversion
        End Get
        Set(value As Date)
            _FechaConversion = value
        End Set
    End Property
    Private _FechaHoraEnviado As Date
    Public Property FechaHoraEnviado() As Date
        Get
            Return _FechaHoraEnviado
        End Get
        Set(value As Date)
            _FechaHoraEnviado = value
        End Set
    End Property
    ''' <summary>
    ''' This is set independently of FechaHoraEnviado, and nothing here requires the reply time to
    ''' be later than the send time.
    ''' </summary>
    Private _FechaHoraRespuesta As Date
    Public Property FechaHoraRespuesta() As Date
        Get
            Return _FechaHoraRespuesta
        End Get
        Set(value As Date)
            _FechaHoraRespuesta = value
        End Set
    End Property
    ''' <summary>
    ''' Decimal keeps exact decimal fractions: 0.1D + 0.2D is exactly 0.3, whereas the same sum in
    ''' Double is 0.30000000000000004. No total here is computed from another, so TotalComprobante
    ''' is whatever the caller assigns.
    ''' </summary>
    Private _TotalComprobante As Decimal
    Public Property TotalComprobante() As Decimal
        Get
            Return _TotalComprobante
        End Get
        Set(value As Decimal)
            _TotalComprobante = value
        End Set
    End Property
    Private _TotalImpuesto As Decimal
    Public Property TotalImpuesto() As Decimal
        Get
            Return _TotalImpuesto
        End Get
        Set(value As Decimal)
            _TotalImpuesto = value
        End Set
    End Property
    Private _TotalDescuento As Decimal
    Public Property TotalDescuento() As Decimal
        Get
            Return _TotalDescuento
        End Get
        Set(value As Decimal)
            _TotalDescuento = value
        End Set
    End Property
    ''' <summary>
    ''' IndError and Error are set separately, so a record can carry error text with IndError 0, or
    ''' the reverse. After Initialize, IndError is 0 and Error is the string "0".
    ''' </summary>
    Private _IndError As Integer
    Public Property IndError() As Integer
        Get
            Return _IndError
        End Get
        Set(value As Integer)
            _IndError = value
        End Set
    End Property
    Private _Error As String
    ''' <summary>
    ''' Error is a Visual Basic keyword, so the declaration needs brackets. After a dot, callers can
    ''' write record.Error without them.
    ''' </summary>
    Public Property [Error]() As String
        Get
            Return _Error
        End Get
        Set(value As String)
            _Error = value
        End Set
    End Property
    ''' <summary>
    ''' The count changes only when a caller assigns it, and nothing in this class increments it.
    ''' </summary>
    Private _NumIntentosEnvio As Integer
    Public Property NumIntentosEnvio() As Integer
        Get
            Return _NumIntentosEnvio
        End Get
        Set(value As Integer)
            _NumIntentosEnvio = value
        End Set
    End Property
    ''' <summary>
    ''' Closing data is spread across IndCerrada, FechaCierra and UsuarioCierra, which are set
    ''' independently. After Initialize they read False, Date.MinValue and "0".
    ''' </summary>
    Private _IndCerrada As Boolean
    Public Property IndCerrada() As Boolean
        Get
            Return _IndCerrada
        End Get
        Set(value As Boolean)
            _IndCerrada = value
        End Set
    End Property
    Private _FechaCierra As Date
    Public Property FechaCierra() As Date
        Get
            Return _FechaCierra
        End Get
        Set(value As Date)
            _FechaCierra = value
        End Set
    End Property
    Private _UsuarioCierra As String
    Public Property UsuarioCierra() As String
        Get
            Return _UsuarioCierra
        End Get
        Set(value As String)
            _UsuarioCierra = value
        End Set
    End Property
    ''' <summary>
    ''' IdFacturaOrigen is Long, the same as IdFactura, so it can hold any id this record's own
    ''' IdFactura can.
    ''' </summary>
    Private _IdFacturaOrigen As Long
    Public Property IdFacturaOrigen() As Long
        Get
            Return _IdFacturaOrigen
        End Get
        Set(value As Long)
            _IdFacturaOrigen = value
        End Set
    End Property

    Private _Sucursal As String
    Public Property Sucursal() As String
        Get
            Return _Sucursal
        End Get
        Set(value As String)
            _Sucursal = value
        End Set
    End Property
    Private _Caja As String
    Public Property Caja() As String
        Get
            Return _Caja
        End Get
        Set(value As String)
            _Caja = value
        End Set
    End Property
    Private _MotivoContingencia As String
    Public Property MotivoContingencia() As String
        Get
            Return _MotivoContingencia
        End Get
        Set(value As String)
            _MotivoContingencia = value
        End Set
    End Property
    ''' <summary>
    ''' Resets every field. The text fields from IdOrigen through UsuarioCierra are assigned the
    ''' integer 0, which Visual Basic turns into the string "0". Only Sucursal, Caja and
    ''' MotivoContingencia become empty strings. Code that checks these fields for emptiness after a
    ''' reset must expect "0".
    ''' </summary>
    Public Sub Initialize()

        ' The Integer 0 assignments to String fields below compile only under Option Strict Off.
        ' With Option Strict On, each would be rejected as an implicit narrowing conversion.
        _IdFactura = 0
        _IdEmisor = 0
        _IdOrigen = 0
        _TipoDocumento = 0
        _Clave = 0
        _ClaveReferencia = 0
        _NumDocumento = 0
        _Moneda = 0
        ' With TipoCambio at 0, any amount multiplied by it after a reset gives 0 until a real
        ' rate is assigned. For example, 1500 * 0 = 0.
        _TipoCambio = 0
        _IdReceptor = 0
        _CondicionVenta = 0
        _PlazoCredito = 0
        _RazonReferencia = 0
        _Xml = 0
        _XmlMensajeHacienda = 0
        _Estado = 0
        _EstadoHacienda = 0
        ' Nothing for a Date gives 0001-01-01 00:00:00, not the 1900-01-01 default used by the
        ' regional and card records. Unset-date checks therefore differ between record types.
        _FechaRegistro = Nothing
        _FechaImpresion = Nothing
        _FechaConversion = Nothing
        _FechaHoraEnviado = Nothing
        _FechaHoraRespuesta = Nothing
        _TotalComprobante = 0
        _TotalImpuesto = 0
        _TotalDescuento = 0
        _IndError = 0
        _Error = 0
        _NumIntentosEnvio = 0
        _IndCerrada = False
        _FechaCierra = Nothing
        _UsuarioCierra = 0
        _IdFacturaOrigen = 0
        ' After this reset, Sucursal = "" is True while Moneda = "" is False, because Moneda
        ' received "0" above.
        _Sucursal = ""
        _Caja = ""
        _MotivoContingencia = ""

    End Sub

End Class

End Namespace
