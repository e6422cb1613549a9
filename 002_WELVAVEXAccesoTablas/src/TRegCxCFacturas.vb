' Holds one invoice or receivable document as plain properties over private fields: identity and
' parties, dates, amounts, status flags and processing data. The constructor runs Initialize, so
' every instance starts from the same reset state, and callers may call Initialize again to clear
' a record before refilling it. Each property only stores and returns its own field, and no setter
' validates input or touches another field. Keeping related values consistent is therefore up to
' the caller.
Namespace WELVAVEX.AccesoTablas
''' <summary>
''' Record for one invoice row. The constructor calls Initialize, so even a fresh instance has empty
''' strings and 1900-01-01 dates rather than Nothing and 0001-01-01.
''' </summary>
Public Class TRegCxCFacturas
    ''' <summary>
    ''' Empresa, Cliente, Vendedor and Cobrador are plain Long ids, and none is checked against any
    ''' other record here.
    ''' </summary>
    Private _Empresa As Long
    Private _Tipo As Long
    ''' <summary>
    ''' Numero is text, so "001" and "1" are different values. Leading zeros and spaces are kept
    ''' exactly as assigned.
    ''' </summary>
    Private _Numero As String
    Private _Cliente As Long
    Private _Vendedor As Long
    Private _Cobrador As Long
    Private _Fecha As Date
    ''' <summary>
    ''' Vencimiento is never computed from Fecha here. Unless assigned, it keeps the 1900-01-01
    ''' reset value, so a test such as Vencimiento &lt; Today is True for it.
    ''' </summary>
    Private _Vencimiento As Date
    ''' <summary>
    ''' Monto and Saldo are set independently. This class does not derive Saldo from Monto and does
    ''' not keep Saldo at or below Monto.
    ''' </summary>
    Private _Monto As Double
    Private _Saldo As Double
    ''' <summary>
    ''' Estado (Integer) and State (Long) are two separate fields. Setting one never changes the
    ''' other.
    ''' </summary>
    Private _Estado As Integer
    Private _Moneda As Long
    Private _Contado As Boolean
    ''' <summary>
    ''' Sucursal is an Integer while the ids around it are Long, so assigning a Long above
    ''' 2,147,483,647 to it throws an OverflowException.
    ''' </summary>
    Private _Sucursal As Integer
    Private _Concepto As String
    Private _CreacionLocal As Boolean
    Private _State As Long
    ''' <summary>
    ''' For a record whose FechaCierre was never set, FechaCierre &gt; any real date is False and
    ''' FechaCierre &lt; any real date is True.
    ''' </summary>
    Private _FechaCierre As Date
    ''' <summary>
    ''' Tramite, Tramitar and TramiteCad are stored separately. No property here derives one from
    ''' another.
    ''' </summary>
    Private _Tramite As Long
    Private _DiaPrimero As Boolean
    ''' <summary>
    ''' FechaDiaPrimero is set apart from DiaPrimero, so DiaPrimero can be True while
    ''' FechaDiaPrimero still holds 1900-01-01.
    ''' </summary>
    Private _FechaDiaPrimero As Date
    ''' <summary>
    ''' These amounts are stored, not derived. With subtotal 100, descuento 10 and ImpVentas 11.7,
    ''' Monto still holds whatever was assigned to it, not 101.7.
    ''' </summary>
    Private _subtotal As Double
    Private _SubExento As Double
    Private _descuento As Double
    Private _ImpVentas As Double
    ''' <summary>
    ''' The property is spelled Cobro_Capital. VB ignores case, so VB code may use either spelling,
    ''' but lookup by name through reflection or data binding needs the exact property name.
    ''' </summary>
    Private _Cobro_capital As Boolean
    Private _Pendiente As Boolean
    Private _Capital As Boolean
    Private _plantilla As Boolean
    ''' <summary>
    ''' tipodoc is a separate Long from Tipo, and setting one leaves the other as it was.
    ''' </summary>
    Private _tipodoc As Long
    Private _comision As Double
    ''' <summary>
    ''' Date values carry a time of day, so the reset value is midnight, 1900-01-01 00:00:00.
    ''' </summary>
    Private _FechaTransaccion As Date
    Private _Tramitar As Boolean
    Private _Tramitacion As Date
    Private _TramiteCad As Long
    Private _Actualizacion As Date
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
    Public Property Vendedor() As Long
        Get
            Return _Vendedor
        End Get
        Set(value As Long)
            _Vendedor = value
        End Set
    End Property
    Public Property Cobrador() As Long
        Get
            Return _Cobrador
        End Get
        Set(value As Long)
            _Cobrador = value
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
    Public Property Estado() As Integer
        Get
            Return _Estado
        End Get
        Set(value As Integer)
            ' Any Integer is accepted, negatives included, and no list of allowed values is
            ' checked.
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
    Public Property Contado() As Boolean
        Get
            Return _Contado
        End Get
        Set(value As Boolean)
            _Contado = value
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
    Public Property Concepto() As String
        Get
            Return _Concepto
        End Get
        Set(value As String)
            _Concepto = value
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
    Public Property Tramite() As Long
        Get
            Return _Tramite
        End Get
        Set(value As Long)
            _Tramite = value
        End Set
    End Property
    Public Property DiaPrimero() As Boolean
        Get
            Return _DiaPrimero
        End Get
        Set(value As Boolean)
            _DiaPrimero = value
        End Set
    End Property
    Public Property FechaDiaPrimero() As Date
        Get
            Return _FechaDiaPrimero
        End Get
        Set(value As Date)
            _FechaDiaPrimero = value
        End Set
    End Property
    Public Property subtotal() As Double
        Get
            Return _subtotal
        End Get
        Set(value As Double)
            _subtotal = value
        End Set
    End Property
    Public Property SubExento() As Double
        Get
            Return _SubExento
        End Get
        Set(value As Double)
            _SubExento = value
        End Set
    End Property
    Public Property descuento() As Double
        Get
            Return _descuento
        End Get
        Set(value As Double)
            _descuento = value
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
    Public Property Cobro_Capital() As Boolean
        Get
            Return _Cobro_capital
        End Get
        Set(value As Boolean)
            _Cobro_capital = value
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
    Public Property Capital() As Boolean
        Get
            Return _Capital
        End Get
        Set(value As Boolean)
            _Capital = value
        End Set
    End Property
    Public Property plantilla() As Boolean
        Get
            Return _plantilla
        End Get
        Set(value As Boolean)
            _plantilla = value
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
    Public Property comision() As Double
        Get
            Return _comision
        End Get
        Set(value As Double)
            _comision = value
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
    Public Property Tramitar() As Boolean
        Get
            Return _Tramitar
        End Get
        Set(value As Boolean)
            _Tramitar = value
        End Set
    End Property
    Public Property Tramitacion() As Date
        Get
            Return _Tramitacion
        End Get
        Set(value As Date)
            _Tramitacion = value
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
    Public Property Actualizacion() As Date
        Get
            Return _Actualizacion
        End Get
        Set(value As Date)
            _Actualizacion = value
        End Set
    End Property
    ''' <summary>
    ''' Resets every field to its default. Date is a value type and cannot hold Nothing, so
    ''' 1900-01-01 marks a date as not set. Test for that value rather than for Date.MinValue, which
    ''' Initialize never produces.
    ''' </summary>
    Public Sub Initialize()
        ' The reset order follows the field declarations. Every field must appear here, or a
        ' reused record keeps that field's value from its previous use.
        _Empresa = 0
        _Tipo = 0
        ' After reset Numero is empty text, so Numero = "" is True and concatenation needs no null
        ' check.
        _Numero = ""
        _Cliente = 0
        _Vendedor = 0
        _Cobrador = 0
        ' The text is turned into a Date by an implicit String-to-Date conversion at run time.
        ' That conversion is only allowed with Option Strict Off.
        _Fecha = "1900/01/01"
        _Vencimiento = "1900/01/01"
        ' A reset record reads as a zero amount with a zero balance. Apart from these zeros and
        ' the 1900-01-01 dates, nothing marks it as unfilled.
        _Monto = 0
        _Saldo = 0
        _Estado = 0
        _Moneda = 0
        ' All Boolean flags reset to False, so a reset record reports every flag as off.
        _Contado = False
        _Sucursal = 0
        _Concepto = ""
        _CreacionLocal = False
        _State = 0
        _FechaCierre = "1900/01/01"

        _Tramite = 0
        _DiaPrimero = False
        _FechaDiaPrimero = "1900/01/01"


        ' The four amount fields reset together, so their total is 0 after reset.
        _subtotal = 0
        _SubExento = 0
        _descuento = 0
        _ImpVentas = 0
        _Cobro_capital = False
        _Pendiente = False
        _Capital = False
        _plantilla = False
        _tipodoc = 0
        _comision = 0
        ' FechaTransaccion, Tramitacion and Actualizacion get the same 1900-01-01 marker as the
        ' other dates, so one comparison value covers every date field.
        _FechaTransaccion = "1900/01/01"
        _Tramitar = False
        _Tramitacion = "1900/01/01"
        _TramiteCad = 0

        ' Actualizacion is only reset here. Nothing in this class stamps it with the current time
        ' when a property changes.
        _Actualizacion = "1900/01/01"
    End Sub
    ''' <summary>
    ''' Calling Initialize here makes a new instance identical to one that has just been reset.
    ''' </summary>
    Public Sub New()
        ' Initialize is not Overridable, so the constructor always runs this class's own reset.
        Initialize()
    End Sub
End Class
End Namespace
