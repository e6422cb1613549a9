' Carries one note record as a flat bag of read-write properties: identifiers, dates, amounts,
' status codes and an attached DataSet of detail rows. Each accessor only stores or returns its
' private field. Nothing in the class ties Saldo to Monto, or keeps Subtotal, ImpVentas and
' Descuento consistent with one another, so whatever fills the object decides those values.
' Initialize is the one step with behavior. Run it before filling the object, because it replaces
' Nothing strings and Date.MinValue dates with "" and the 1900 placeholder.
Namespace WELVAVEX.AccesoTablas
Public Class TRegCxCNotas
    Private _Empresa As Long
    Private _Tipo As Long
    Private _Numero As String
    Private _Cliente As Long
    Private _Fecha As Date
    Private _Vencimiento As Date
    Private _Usuario As String
    Private _Monto As Double
    ''' <summary>
    ''' Saldo is stored on its own and is not derived from Monto here, so a loader must set both.
    ''' </summary>
    Private _Saldo As Double
    Private _Concepto As String
    Private _Estado As Long
    Private _Moneda As Long
    ''' <summary>
    ''' Sucursal is an Integer while the other codes are Long. Assigning a Long beyond the Int32
    ''' range through the property fails with an overflow during conversion.
    ''' </summary>
    Private _Sucursal As Integer
    Private _CreacionLocal As Boolean
    Private _CopiasPrint As Long
    ''' <summary>
    ''' State and Estado are independent fields, and no code here keeps them in step.
    ''' </summary>
    Private _State As Long
    Private _FechaCierre As Date
    Private _tramite As Long
    Private _Pendiente As Boolean
    ''' <summary>
    ''' ImpVentas, Subtotal and Descuento are kept exactly as given, and the class computes no total
    ''' from them.
    ''' </summary>
    Private _ImpVentas As Double
    Private _Subtotal As Double
    Private _Descuento As Double
    Private _tipodoc As Long
    Private _FechaTransaccion As Date
    Private _TramiteCad As Long
    Private _TipoReversion As Long
    Private _FechaReversion As Date
    Private _Actualizacion As Date
    ''' <summary>
    ''' The DataSet is held by reference: the getter returns the same object it was given, so
    ''' changes a caller makes to its tables also show in this record. It is Nothing before
    ''' assignment and after Initialize, so readers must check it before touching Tables.
    ''' </summary>
    Private _Detalle As DataSet
    Private _EsMora As Boolean

    Public Property Empresa() As Long
        Get
            Return _Empresa
        End Get
        Set(value As Long)
            _Empresa = value
        End Set
    End Property
    Public Property Tipo() As Long
        Get
            Return _Tipo
        End Get
        Set(value As Long)
            _Tipo = value
        End Set
    End Property
    Public Property Numero() As String
        Get
            Return _Numero
        End Get
        Set(value As String)
            _Numero = value
        End Set
    End Property
    Public Property Cliente() As Long
        Get
            Return _Cliente
        End Get
        Set(value As Long)
            _Cliente = value
        End Set
    End Property
    Public Property Fecha() As Date
        Get
            Return _Fecha
        End Get
        Set(value As Date)
            _Fecha = value
        End Set
    End Property
    Public Property Vencimiento() As Date
        Get
            Return _Vencimiento
        End Get
        Set(value As Date)
            _Vencimiento = value
        End Set
    End Property
    Public Property Usuario() As String
        Get
            Return _Usuario
        End Get
        Set(value As String)
            _Usuario = value
        End Set
    End Property
    Public Property Monto() As Double
        Get
            Return _Monto
        End Get
        Set(value As Double)
            _Monto = value
        End Set
    End Property
    Public Property Saldo() As Double
        Get
            Return _Saldo
        End Get
        Set(value As Double)
            _Saldo = value
        End Set
    End Property
    Public Property Concepto() As String
        Get
            Return _Concepto
        End Get
        Set(value As String)
            _Concepto = value
        End Set
    End Property
    Public Property Estado() As Long
        Get
            Return _Estado
        End Get
        Set(value As Long)
            _Estado = value
        End Set
    End Property
    Public Property Moneda() As Long
        Get
            Return _Moneda
        End Get
        Set(value As Long)
            _Moneda = value
        End Set
    End Property
    Public Property Sucursal() As Integer
        Get
            Return _Sucursal
        End Get
        Set(value As Integer)
            _Sucursal = value
        End Set
    End Property
    Public Property CreacionLocal() As Boolean
        Get
            Return _CreacionLocal
        End Get
        Set(value As Boolean)
            _CreacionLocal = value
        End Set
    End Property
    Public Property CopiasPrint() As Long
        Get
            Return _CopiasPrint
        End Get
        Set(value As Long)
            _CopiasPrint = value
        End Set
    End Property
    Public Property State() As Long
        Get
            Return _State
        End Get
        Set(value As Long)
            _State = value
        End Set
    End Property
    Public Property FechaCierre() As Date
        Get
            Return _FechaCierre
        End Get
        Set(value As Date)
            _FechaCierre = value
        End Set
    End Property
    Public Property tramite() As Long
        Get
            Return _tramite
        End Get
        Set(value As Long)
            _tramite = value
        End Set
    End Property

    Public Property Pendiente() As Boolean
        Get
            Return _Pendiente
        End Get
        Set(value As Boolean)
            _Pendiente = value
        End Set
    End Property
    Public Property ImpVentas() As Double
        Get
            Return _ImpVentas
        End Get
        Set(value As Double)
            _ImpVentas = value
        End Set
    End Property
    Public Property Subtotal() As Double
        Get
            Return _Subtotal
        End Get
        Set(value As Double)
            _Subtotal = value
        End Set
    End Property
    Public Property Descuento() As Double
        Get
            Return _Descuento
        End Get
        Set(value As Double)
            _Descuento = value
        End Set
    End Property
    Public Property tipodoc() As Long
        Get
            Return _tipodoc
        End Get
        Set(value As Long)
            _tipodoc = value
        End Set
    End Property
    Public Property FechaTransaccion() As Date
        Get
            Return _FechaTransaccion
        End Get
        Set(value As Date)
            _FechaTransaccion = value
        End Set
    End Property
    Public Property TramiteCad() As Long
        Get
            Return _TramiteCad
        End Get
        Set(value As Long)
            _TramiteCad = value
        End Set
    End Property
    Public Property TipoReversion() As Long
        Get
            Return _TipoReversion
        End Get
        Set(value As Long)
            _TipoReversion = value
        End Set
    End Property
    Public Property FechaReversion() As Date
        Get
            Return _FechaReversion
        End Get
        Set(value As Date)
            _FechaReversion = value
        End Set
    End Property
    Public Property Actualizacion() As Date
        Get
            Return _Actualizacion
        End Get
        Set(value As Date)
            _Actualizacion = value
        End Set
    End Property
    Public Property Detalle() As DataSet
        Get
            Return _Detalle
        End Get
        Set(value As DataSet)
            _Detalle = value
        End Set
    End Property
    Public Property EsMora() As Boolean
        Get
            Return _EsMora
        End Get
        Set(value As Boolean)
            _EsMora = value
        End Set
    End Property
    ''' <summary>
    ''' Resets all thirty fields: numbers to 0, flags to False, strings to "", Detalle to Nothing
    ''' and the six date fields to 1 January 1900. If an instance is reused for another note without
    ''' calling this, any property that is not reassigned keeps the previous note's value.
    ''' </summary>
    Public Sub Initialize()
        _Empresa = 0
        _Tipo = 0
        _Numero = ""
        _Cliente = 0
        ' Each date string is converted to a Date by VB's implicit conversion. After Initialize,
        ' code that reads Vencimiento, FechaCierre or FechaReversion should treat 1900/01/01, not
        ' Date.MinValue, as the not-set marker.
        _Fecha = "1900/01/01"
        _Vencimiento = "1900/01/01"
        _Usuario = ""
        _Monto = 0
        _Saldo = 0
        _Concepto = ""
        _Estado = 0
        _Moneda = 0
        _Sucursal = 0
        _CreacionLocal = False
        _CopiasPrint = 0
        _State = 0
        _FechaCierre = "1900/01/01"
        _tramite = 0
        _Pendiente = False
        _ImpVentas = 0
        _Subtotal = 0
        _Descuento = 0
        _tipodoc = 0
        _FechaTransaccion = "1900/01/01"
        _TramiteCad = 0
        _TipoReversion = 0
        _FechaReversion = "1900/01/01"
        _Actualizacion = "1900/01/01"
        ' Clearing the reference does not dispose the previous DataSet, and any other holder of it
        ' keeps it alive.
        _Detalle = Nothing
        _EsMora = False
    End Sub
End Class
End Namespace
