' Describes one payment line of a receipt, held in TRegSAPRecibo.DetalleFormaPago. TipoPago gives
' the kind of payment, and the other properties fall into groups. These are an account with up to
' five cost centers; the amount, currency code and date; bank account and cheque data; a transfer
' description; and card data. The card group includes commission and retention amounts, each
' paired with its own account string. Every property is an independent pass-through to its field.
' Nothing ties a group to TipoPago or clears the groups that do not apply, so unused groups stay
' at their defaults.
Namespace WELVAVEX.AccesoTablas
Public Class TRegSAPReciboDetalleFormaPago
    Private _TipoPago As EReciboFormaPago
    Private _Cuenta As String
    Private _CentroCosto As String
    ''' <summary>
    ''' Five fixed slots rather than a collection. A sixth cost center would need a new field and
    ''' property.
    ''' </summary>
    Private _CentroCosto2 As String
    Private _CentroCosto3 As String
    Private _CentroCosto4 As String
    Private _CentroCosto5 As String
    ''' <summary>
    ''' MontoLinea is a Double, with the binary rounding that brings. It is not checked against the
    ''' header or other lines, so the class does not ensure the lines add up to any total.
    ''' </summary>
    Private _MontoLinea As Double
    ''' <summary>
    ''' Currency here is a string code, while the receipt header carries both an integer id and an
    ''' interface code. Nothing keeps them in agreement.
    ''' </summary>
    Private _Moneda As String
    ''' <summary>
    ''' Starts at DateTime.MinValue until set, since there is no Initialize.
    ''' </summary>
    Private _FechaFormaPago As DateTime
    Private _Banco As String
    Private _CuentaBancaria As String
    Private _NumeroCheque As String
    Private _TransferenciaDescripcion As String
    Private _TarjetaCodigo As String
    ''' <summary>
    ''' Card number and voucher are kept as strings, so leading zeros and any separators survive as
    ''' typed.
    ''' </summary>
    Private _TarjetaNumero As String
    Private _TarjetaVoucher As String
    Private _TarjetaNombre As String
    ''' <summary>
    ''' The card is identified both by the integer TarjetaID and by the string TarjetaCodigo. The
    ''' class relates neither to the other.
    ''' </summary>
    Private _TarjetaID As Integer
    Private _TarjetaNombreTarjeta As String
    ''' <summary>
    ''' Commission and retention each come as an amount with a separate account string. The class
    ''' computes neither amount from MontoLinea, so callers supply both values.
    ''' </summary>
    Private _TarjetaComision As Double
    Private _TarjetaComisionCuenta As String
    Private _TarjetaRetension As Double
    Private _TarjetaRetensionCuenta As String

    Public Property TipoPago() As EReciboFormaPago
        Get
            Return _TipoPago
        End Get
        Set(value As EReciboFormaPago)
            _TipoPago = value
        End Set
    End Property

    Public Property Cuenta() As String
        Get
            Return _Cuenta
        End Get
        Set(value As String)
            _Cuenta = value
        End Set
    End Property

    Public Property CentroCosto() As String
        Get
            Return _CentroCosto
        End Get
        Set(value As String)
            _CentroCosto = value
        End Set
    End Property

    Public Property CentroCosto2() As String
        Get
            Return _CentroCosto2
        End Get
        Set(value As String)
            _CentroCosto2 = value
        End Set
    End Property

    Public Property CentroCosto3() As String
        Get
            Return _CentroCosto3
        End Get
        Set(value As String)
            _CentroCosto3 = value
        End Set
    End Property

    Public Property CentroCosto4() As String
        Get
            Return _CentroCosto4
        End Get
        Set(value As String)
            _CentroCosto4 = value
        End Set
    End Property

    Public Property CentroCosto5() As String
        Get
            Return _CentroCosto5
        End Get
        Set(value As String)
            _CentroCosto5 = value
        End Set
    End Property

    Public Property MontoLinea() As Double
        Get
            Return _MontoLinea
        End Get
        Set(value As Double)
            _MontoLinea = value
        End Set
    End Property

    Public Property Moneda() As String
        Get
            Return _Moneda
        End Get
        Set(value As String)
            _Moneda = value
        End Set
    End Property

    Public Property FechaFormaPago() As DateTime
        Get
            Return _FechaFormaPago
        End Get
        Set(value As DateTime)
            _FechaFormaPago = value
        End Set
    End Property

    Public Property Banco() As String
        Get
            Return _Banco
        End Get
        Set(value As String)
            _Banco = value
        End Set
    End Property

    Public Property CuentaBancaria() As String
        Get
            Return _CuentaBancaria
        End Get
        Set(value As String)
            _CuentaBancaria = value
        End Set
    End Property

    Public Property NumeroCheque() As String
        Get
            Return _NumeroCheque
        End Get
        Set(value As String)
            _NumeroCheque = value
        End Set
    End Property

    Public Property TransferenciaDescripcion() As String
        Get
            Return _TransferenciaDescripcion
        End Get
        Set(value As String)
            _TransferenciaDescripcion = value
        End Set
    End Property

    Public Property TarjetaCodigo() As String
        Get
            Return _TarjetaCodigo
        End Get
        Set(value As String)
            _TarjetaCodigo = value
        End Set
    End Property

    Public Property TarjetaNumero() As String
        Get
            Return _TarjetaNumero
        End Get
        Set(value As String)
            _TarjetaNumero = value
        End Set
    End Property

    Public Property TarjetaVoucher() As String
        Get
            Return _TarjetaVoucher
        End Get
        Set(value As String)
            _TarjetaVoucher = value
        End Set
    End Property

    Public Property TarjetaNombre() As String
        Get
            Return _TarjetaNombre
        End Get
        Set(value As String)
            _TarjetaNombre = value
        End Set
    End Property

    Public Property TarjetaID() As Integer
        Get
            Return _TarjetaID
        End Get
        Set(value As Integer)
            _TarjetaID = value
        End Set
    End Property

    Public Property TarjetaNombreTarjeta() As String
        Get
            Return _TarjetaNombreTarjeta
        End Get
        Set(value As String)
            _TarjetaNombreTarjeta = value
        End Set
    End Property

    Public Property TarjetaComision() As Double
        Get
            Return _TarjetaComision
        End Get
        Set(value As Double)
            _TarjetaComision = value
        End Set
    End Property

    Public Property TarjetaComisionCuenta() As String
        Get
            Return _TarjetaComisionCuenta
        End Get
        Set(value As String)
            _TarjetaComisionCuenta = value
        End Set
    End Property

    Public Property TarjetaRetension() As Double
        Get
            Return _TarjetaRetension
        End Get
        Set(value As Double)
            _TarjetaRetension = value
        End Set
    End Property

    Public Property TarjetaRetensionCuenta() As String
        Get
            Return _TarjetaRetensionCuenta
        End Get
        Set(value As String)
            _TarjetaRetensionCuenta = value
        End Set
    End Property

End Class
End Namespace
