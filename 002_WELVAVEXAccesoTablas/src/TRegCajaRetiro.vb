' Holds one in-memory record of integer keys, a date, a set of Double amounts, four DataSet
' attachments and two strings, with one boolean flag alongside. Every property is a plain
' pass-through to its private field, so the class checks nothing: negative amounts, zero keys or a
' Nothing DataSet are stored as given. Initialize is the only logic; it puts each declared field
' back to zero, an empty string, Nothing or a 1900-01-01 date, so one instance can be reused for
' another record. The auto-property EsCierre is not part of that reset.
Namespace WELVAVEX.AccesoTablas
Public Class TRegCajaRetiro
    ''' <summary>
    ''' Before Initialize runs, Integer and Double fields start at 0, String fields at Nothing and
    ''' the Date field at 0001-01-01, which differ from the values Initialize sets.
    ''' </summary>
    Private _Emp_id As Integer
    Public Property Emp_id() As Integer
        Get
            Return Me._Emp_id
        End Get
        Set(ByVal value As Integer)
            Me._Emp_id = value
        End Set
    End Property
    Private _Suc_id As Integer
    Public Property Suc_id() As Integer
        Get
            Return Me._Suc_id
        End Get
        Set(ByVal value As Integer)
            Me._Suc_id = value
        End Set
    End Property
    Private _Caja_id As Integer
    Public Property Caja_id() As Integer
        Get
            Return Me._Caja_id
        End Get
        Set(ByVal value As Integer)
            Me._Caja_id = value
        End Set
    End Property
    Private _Cierre_id As Integer
    Public Property Cierre_id() As Integer
        Get
            Return Me._Cierre_id
        End Get
        Set(ByVal value As Integer)
            Me._Cierre_id = value
        End Set
    End Property
    Private _Retiro_id As Integer
    Public Property Retiro_id() As Integer
        Get
            Return Me._Retiro_id
        End Get
        Set(ByVal value As Integer)
            Me._Retiro_id = value
        End Set
    End Property
    Private _Operacion_id As Integer
    Public Property Operacion_id() As Integer
        Get
            Return Me._Operacion_id
        End Get
        Set(ByVal value As Integer)
            Me._Operacion_id = value
        End Set
    End Property
    Private _Usuario_id As Integer
    Public Property Usuario_id() As Integer
        Get
            Return Me._Usuario_id
        End Get
        Set(ByVal value As Integer)
            Me._Usuario_id = value
        End Set
    End Property
    ''' <summary>
    ''' Holds both date and time; Initialize sets it to midnight on 1900-01-01, not to the Date
    ''' default of 0001-01-01.
    ''' </summary>
    Private _Fecha As Date
    Public Property Fecha() As Date
        Get
            Return Me._Fecha
        End Get
        Set(ByVal value As Date)
            Me._Fecha = value
        End Set
    End Property
    Private _Usuario_Autoriza As Integer
    Public Property Usuario_Autoriza() As Integer
        Get
            Return Me._Usuario_Autoriza
        End Get
        Set(ByVal value As Integer)
            Me._Usuario_Autoriza = value
        End Set
    End Property
    ''' <summary>
    ''' Each amount field stores any Double as given, with no rounding, sign check or link to the
    ''' other amounts or to the detail DataSets.
    ''' </summary>
    Private _Efectivo As Double
    Public Property Efectivo() As Double
        Get
            Return Me._Efectivo
        End Get
        Set(ByVal value As Double)
            Me._Efectivo = value
        End Set
    End Property
    Private _MonedaExt As Double
    Public Property MonedaExt() As Double
        Get
            Return Me._MonedaExt
        End Get
        Set(ByVal value As Double)
            Me._MonedaExt = value
        End Set
    End Property
    Private _Cheque As Double
    Public Property Cheque() As Double
        Get
            Return Me._Cheque
        End Get
        Set(ByVal value As Double)
            Me._Cheque = value
        End Set
    End Property
    Private _Tarjeta As Double
    Public Property Tarjeta() As Double
        Get
            Return Me._Tarjeta
        End Get
        Set(ByVal value As Double)
            Me._Tarjeta = value
        End Set
    End Property
    Private _Monedero As Double
    Public Property Monedero() As Double
        Get
            Return Me._Monedero
        End Get
        Set(ByVal value As Double)
            Me._Monedero = value
        End Set
    End Property
    Private _Cupon As Double
    Public Property Cupon() As Double
        Get
            Return Me._Cupon
        End Get
        Set(ByVal value As Double)
            Me._Cupon = value
        End Set
    End Property
    Private _Retiro_FondoCaja As Double
    Public Property Retiro_FondoCaja() As Double
        Get
            Return Me._Retiro_FondoCaja
        End Get
        Set(ByVal value As Double)
            Me._Retiro_FondoCaja = value
        End Set
    End Property
    Private _NotaCredito As Double
    Public Property NotaCredito() As Double
        Get
            Return Me._NotaCredito
        End Get
        Set(ByVal value As Double)
            Me._NotaCredito = value
        End Set
    End Property
    ''' <summary>
    ''' Stores the caller's DataSet reference, so rows changed through the caller's variable are
    ''' seen here too, and Initialize only drops the reference without touching the DataSet.
    ''' </summary>
    Private _Detalle As DataSet
    Public Property Detalle() As DataSet
        Get
            Return Me._Detalle
        End Get
        Set(ByVal value As DataSet)
            Me._Detalle = value
        End Set
    End Property
    Private _Denominaciones As DataSet
    Public Property Denominaciones() As DataSet
        Get
            Return Me._Denominaciones
        End Get
        Set(ByVal value As DataSet)
            Me._Denominaciones = value
        End Set
    End Property
    Private _Tarjetas As DataSet
    Public Property Tarjetas() As DataSet
        Get
            Return Me._Tarjetas
        End Get
        Set(ByVal value As DataSet)
            Me._Tarjetas = value
        End Set
    End Property
    Private _Cheques As DataSet
    Public Property Cheques() As DataSet
        Get
            Return Me._Cheques
        End Get
        Set(ByVal value As DataSet)
            Me._Cheques = value
        End Set
    End Property
    ''' <summary>
    ''' Reads back Nothing until Initialize or the setter runs, and "" after Initialize, so callers
    ''' that test for an empty value must handle both.
    ''' </summary>
    Private _Retiro_Tipo As String
    Public Property Retiro_Tipo() As String
        Get
            Return Me._Retiro_Tipo
        End Get

        Set(ByVal value As String)
            Me._Retiro_Tipo = value
        End Set
    End Property
    Private _TipoGasto_id As Integer
    Public Property TipoGasto_id() As Integer
        Get
            Return Me._TipoGasto_id
        End Get
        Set(ByVal value As Integer)
            Me._TipoGasto_id = value
        End Set
    End Property
    Private _Retiro_Estado As String
    Public Property Retiro_Estado() As String
        Get
            Return Me._Retiro_Estado
        End Get
        Set(ByVal value As String)
            Me._Retiro_Estado = value
        End Set
    End Property
    Private _GiftCard As Double
    Public Property GiftCard() As Double
        Get
            Return Me._GiftCard
        End Get
        Set(ByVal value As Double)
            Me._GiftCard = value
        End Set
    End Property
    Private _Transferencia As Double
    Public Property Transferencia() As Double
        Get
            Return Me._Transferencia
        End Get
        Set(ByVal value As Double)
            Me._Transferencia = value
        End Set
    End Property
    Private _Otra As Double
    Public Property Otra() As Double
        Get
            Return Me._Otra
        End Get
        Set(ByVal value As Double)
            Me._Otra = value
        End Set
    End Property
    ''' <summary>
    ''' Resets every explicitly declared field, so a reused instance carries no amounts, keys or
    ''' DataSets from the previous record; EsCierre keeps its old value.
    ''' </summary>
    Public Sub Initialize()
        Me._Emp_id = 0
        Me._Suc_id = 0
        ' For an Integer, assigning Nothing stores 0, so these three keys end up 0 like the other
        ' ids.
        Me._Caja_id = Nothing
        Me._Cierre_id = Nothing
        Me._Retiro_id = Nothing
        Me._Operacion_id = 0
        Me._Usuario_id = 0
        ' The String is converted to a Date implicitly, which compiles only while Option Strict is
        ' off; the result is 1900-01-01 at midnight.
        Me._Fecha = "1900/01/01"
        Me._Usuario_Autoriza = 0
        Me._Efectivo = 0
        Me._MonedaExt = 0
        Me._Cheque = 0
        Me._Tarjeta = 0
        Me._Monedero = 0
        Me._Cupon = 0
        Me._NotaCredito = 0
        ' Only the references are cleared; the DataSets themselves are left as they were for any
        ' other holder.
        Me._Detalle = Nothing
        Me._Denominaciones = Nothing
        Me._Tarjetas = Nothing
        Me._Cheques = Nothing
        ' Both strings become "" rather than Nothing, so calls such as Length work on them after
        ' Initialize.
        Me._Retiro_Tipo = ""
        Me._TipoGasto_id = 0
        Me._Retiro_Estado = ""

        ' These four amounts are reset after the strings, and the order has no effect because each
        ' assignment touches only its own field.
        Me._Retiro_FondoCaja = 0
        Me._GiftCard = 0
        Me._Transferencia = 0
        Me._Otra = 0
    End Sub
    ' Part 020: True when the withdrawal closes the register.
    Public Property EsCierre As Boolean
End Class
End Namespace
