' Holds one local purchase order header as plain data. Each public property reads and writes its
' own private field with no checks, conversion or side effects, so whatever a caller stores is
' what it reads back. Nothing links the fields to one another, so totals, dates and user ids are
' only as consistent as the code that fills them. Initialize is the only Sub here and resets most
' fields to fixed defaults. An instance that skips it keeps the runtime defaults instead, such as
' Nothing for text and 0001-01-01 for dates.
Namespace WELVAVEX.AccesoTablas
''' <summary>
''' Header of a local purchase order; its lines use TRegOrdenLocalDetalle. Header amounts are stored
''' values, and nothing here derives them from the lines.
''' </summary>
Public Class TRegOrdenLocal
    Private _Emp_Id As Integer
    Private _Suc_Id As Integer
    ''' <summary>
    ''' Long here, but Orden_Id is Integer in TRegOrdenLocalDetalle and TRegMovimiento. Copying a
    ''' value above 2,147,483,647 into those raises OverflowException.
    ''' </summary>
    Private _Orden_Id As Long
    Private _Bodega_Id As Integer
    ''' <summary>
    ''' Prov_Id is Long while Emp_Id, Suc_Id, Bodega_Id and Agencia_Id are Integer, so provider ids
    ''' accept values above 2,147,483,647 that the other ids cannot hold.
    ''' </summary>
    Private _Prov_Id As Long
    Private _Agencia_Id As Integer
    ''' <summary>
    ''' Money fields are Double and can carry binary rounding error. Round before comparing the
    ''' header against summed lines.
    ''' </summary>
    Private _Descuento_Global As Double
    Private _Observacion As String
    Private _Costo_Bruto As Double
    Private _Descuento As Double
    Private _ProntoPago As Double
    Private _Impuesto As Double
    ''' <summary>
    ''' Costo_Neto is stored, not computed. Changing Costo_Bruto, Descuento, ProntoPago, Impuesto or
    ''' Gasto through their setters leaves it unchanged, so a caller that edits any of them must set
    ''' this one as well.
    ''' </summary>
    Private _Costo_Neto As Double
    Private _Estado As String
    Private _Consignacion As Boolean
    Private _Fecha_Crea As Date
    ''' <summary>
    ''' User ids are Long here and Integer in TRegMovimiento. A value moved across must fit Integer.
    ''' </summary>
    Private _Usuario_Crea As Long
    Private _Fecha_Aplica As Date
    Private _Usuario_Aplica As Long
    Private _Fecha_Anula As Date
    Private _Usuario_Anula As Long
    ''' <summary>
    ''' The setter stores any underlying value of TTipo_transito, even one with no named member,
    ''' because assigning an enum does not check its range.
    ''' </summary>
    Private _Tipo_Transito As TTipo_transito
    Private _Gasto As Double
    Private _Monto_Bonificacion As Double
    Private _Prov_distribuye As Boolean
    ''' <summary>
    ''' Date is a value type and cannot be Nothing, so after Initialize an estimate that was never
    ''' set reads as 1900-01-01.
    ''' </summary>
    Private _Fecha_Entrada_Estimada As Date
    Private _Descuento_Financiero As Double
    ''' <summary>
    ''' Int16 holds at most 32,767 days.
    ''' </summary>
    Private _Dias_Descuento_Financiero As Int16
    Private _Numero_Compra_Dirigida As Integer
    Private _Estado_Interfaz As String
    ''' <summary>
    ''' Tipo and Pedido_Id are plain Integers with no enum or check behind them, so any value,
    ''' negative or zero included, is stored.
    ''' </summary>
    Private _Tipo As Integer
    ''' <summary>
    ''' Initialize never assigns this field, nor Tipo or Numero_Compra_Dirigida. A reused instance
    ''' therefore keeps the previous order's values here unless the caller sets them.
    ''' </summary>
    Private _Pedido_Id As Integer


    ''' <summary>
    ''' Every property below has the same shape: Get returns the backing field and Set stores the
    ''' value as given. Assigning a property is the same as writing its field and cannot fail inside
    ''' the setter.
    ''' </summary>
    Public Property Pedido_Id() As Integer
        Get
            Return _Pedido_Id
        End Get
        Set(value As Integer)
            _Pedido_Id = value
        End Set
    End Property

    Public Property Tipo() As Integer
        Get
            Return _Tipo
        End Get
        Set(value As Integer)
            _Tipo = value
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

    Public Property Suc_Id() As Integer
        Get
            Return _Suc_Id
        End Get
        Set(value As Integer)
            _Suc_Id = value
        End Set
    End Property

    Public Property Orden_Id As Long
        Get
            Return _Orden_Id
        End Get
        Set(value As Long)
            _Orden_Id = value
        End Set
    End Property

    Public Property Bodega_Id() As Integer
        Get
            Return _Bodega_Id
        End Get
        Set(value As Integer)
            _Bodega_Id = value
        End Set
    End Property

    Public Property Prov_Id() As Long
        Get
            Return _Prov_Id
        End Get
        Set(value As Long)
            _Prov_Id = value
        End Set
    End Property

    Public Property Agencia_Id As Integer
        Get
            Return _Agencia_Id
        End Get
        Set(value As Integer)
            _Agencia_Id = value
        End Set
    End Property

    Public Property Descuento_Global() As Double
        Get
            Return _Descuento_Global
        End Get
        Set(value As Double)
            _Descuento_Global = value
        End Set
    End Property

    ''' <summary>
    ''' Reads Nothing, not "", until Initialize or this setter runs, because String fields start as
    ''' Nothing. Calling .Length or .Trim on it before then raises NullReferenceException.
    ''' </summary>
    Public Property Observacion() As String
        Get
            Return _Observacion
        End Get
        Set(value As String)
            _Observacion = value
        End Set
    End Property

    Public Property Costo_Bruto() As Double
        Get
            Return _Costo_Bruto
        End Get
        Set(value As Double)
            _Costo_Bruto = value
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

    Public Property ProntoPago() As Double
        Get
            Return _ProntoPago
        End Get
        Set(value As Double)
            _ProntoPago = value
        End Set
    End Property

    Public Property Impuesto() As Double
        Get
            Return _Impuesto
        End Get
        Set(value As Double)
            _Impuesto = value
        End Set
    End Property

    Public Property Costo_Neto() As Double
        Get
            Return _Costo_Neto
        End Get
        Set(value As Double)
            _Costo_Neto = value
        End Set
    End Property

    ''' <summary>
    ''' After Initialize this reads "", while Estado_Interfaz reads "NA". Code that checks for an
    ''' unset value must test each field against its own default.
    ''' </summary>
    Public Property Estado() As String
        Get
            Return _Estado
        End Get
        Set(value As String)
            _Estado = value
        End Set
    End Property

    Public Property Consignacion() As Boolean
        Get
            Return _Consignacion
        End Get
        Set(value As Boolean)
            _Consignacion = value
        End Set
    End Property

    ''' <summary>
    ''' Before Initialize this holds Date.MinValue (0001-01-01), not 1900-01-01. A test against the
    ''' 1900 value only matches on instances that went through Initialize.
    ''' </summary>
    Public Property Fecha_Crea() As Date
        Get
            Return _Fecha_Crea
        End Get
        Set(value As Date)
            _Fecha_Crea = value
        End Set
    End Property

    Public Property Usuario_Crea() As Long
        Get
            Return _Usuario_Crea
        End Get
        Set(value As Long)
            _Usuario_Crea = value
        End Set
    End Property

    Public Property Fecha_Aplica() As Date
        Get
            Return _Fecha_Aplica
        End Get
        Set(value As Date)
            _Fecha_Aplica = value
        End Set
    End Property

    Public Property Usuario_Aplica() As Long
        Get
            Return _Usuario_Aplica
        End Get
        Set(value As Long)
            _Usuario_Aplica = value
        End Set
    End Property

    Public Property Fecha_Anula() As Date
        Get
            Return _Fecha_Anula
        End Get
        Set(value As Date)
            _Fecha_Anula = value
        End Set
    End Property

    Public Property Usuario_Anula() As Long
        Get
            Return _Usuario_Anula
        End Get
        Set(value As Long)
            _Usuario_Anula = value
        End Set
    End Property

    Public Property Tipo_Transito() As TTipo_transito
        Get
            Return _Tipo_Transito
        End Get
        Set(value As TTipo_transito)
            _Tipo_Transito = value
        End Set
    End Property

    Public Property Gasto() As Double
        Get
            Return _Gasto
        End Get
        Set(value As Double)
            _Gasto = value
        End Set
    End Property

    Public Property Monto_Bonificacion() As Double
        Get
            Return _Monto_Bonificacion
        End Get
        Set(value As Double)
            _Monto_Bonificacion = value
        End Set
    End Property

    Public Property Prov_distribuye() As Boolean
        Get
            Return _Prov_distribuye
        End Get
        Set(value As Boolean)
            _Prov_distribuye = value
        End Set
    End Property

    Public Property Fecha_Entrada_Estimada() As Date
        Get
            Return _Fecha_Entrada_Estimada
        End Get
        Set(value As Date)
            _Fecha_Entrada_Estimada = value
        End Set
    End Property

    Public Property Descuento_Financiero() As Double
        Get
            Return _Descuento_Financiero
        End Get
        Set(value As Double)
            _Descuento_Financiero = value
        End Set
    End Property
    ''' <summary>
    ''' Under VB's default overflow checking, passing an Integer or Long above 32,767 raises
    ''' OverflowException at the conversion to Int16, before the setter body runs. For example,
    ''' 40000 fails here.
    ''' </summary>
    Public Property Dias_Descuento_Financiero() As Int16
        Get
            Return _Dias_Descuento_Financiero
        End Get
        Set(value As Int16)
            _Dias_Descuento_Financiero = value
        End Set
    End Property
    Public Property Numero_Compra_Dirigida() As Integer
        Get
            Return _Numero_Compra_Dirigida
        End Get
        Set(value As Integer)
            _Numero_Compra_Dirigida = value
        End Set
    End Property
    Public Property Estado_Interfaz() As String
        Get
            Return _Estado_Interfaz
        End Get
        Set(value As String)
            _Estado_Interfaz = value
        End Set
    End Property

    ''' <summary>
    ''' Non-zero defaults set here: dates become 1900-01-01, Tipo_Transito becomes Aplica,
    ''' Dias_Descuento_Financiero becomes 1 and Estado_Interfaz becomes "NA".
    ''' </summary>
    Public Sub Initialize()
        ' Each assignment stands alone, so their order carries no meaning. A field added to the
        ' class needs its own line here, or it keeps its previous value when an instance is reset
        ' and reused.
        _Emp_Id = 0
        _Suc_Id = 0
        _Orden_Id = 0
        _Bodega_Id = 0
        _Prov_Id = 0
        _Agencia_Id = 0
        _Descuento_Global = 0
        ' Observacion and Estado are set to "" rather than Nothing, so string methods can be
        ' called on them safely after a reset.
        _Observacion = ""
        _Costo_Bruto = 0
        _Descuento = 0
        _ProntoPago = 0
        _Impuesto = 0
        _Costo_Neto = 0
        _Estado = ""
        _Consignacion = False
        ' The text literal is converted to a Date when assigned, which compiles only with Option
        ' Strict Off.
        _Fecha_Crea = "1900/01/01"
        _Usuario_Crea = 0
        _Fecha_Aplica = "1900/01/01"
        _Usuario_Aplica = 0
        _Fecha_Anula = "1900/01/01"
        _Usuario_Anula = 0
        ' Tipo_Transito gets a named member instead of the enum's zero value that an instance has
        ' before Initialize.
        _Tipo_Transito = TTipo_transito.Aplica
        _Gasto = 0
        _Monto_Bonificacion = 0
        _Prov_distribuye = False
        _Fecha_Entrada_Estimada = "1900/01/01"
        ' After Initialize, a header has a zero financial discount paired with a one-day term, not
        ' both values at zero.
        _Descuento_Financiero = 0
        ' Starts at 1, not 0, unlike the other numeric fields.
        _Dias_Descuento_Financiero = 1
        ' Same "NA" default as TRegMovimiento, so empty text here does not mean a reset record.
        _Estado_Interfaz = "NA"
    End Sub

End Class
End Namespace
