' Keeps one slip header as a plain record: each property reads and writes only its own private
' field, with no checks, conversion or side effects, and no property reads another. Initialize is
' the only member that touches several fields at once. It puts every field back to a fixed blank
' state, so one instance can be reused for a new slip if Initialize is called before the
' properties are filled.
Namespace WELVAVEX.AccesoTablas
''' <summary>
''' Holds the header of one goods-receipt slip for a warehouse in a branch. Subtotal, Descuento,
''' Impuesto and Total are stored as given; nothing here keeps Total consistent with the other
''' amounts, so whoever changes one must set the rest.
''' </summary>
Public Class TRegBoletaLocal
    ''' <summary>
    ''' The setters accept any Integer, including 0 and negatives. Since 0 is also what Initialize
    ''' leaves, a stored 0 cannot be told apart from an id that was never set.
    ''' </summary>
    Private _Emp_Id As Integer
    Private _Suc_Id As Integer
    Private _Bodega_Id As Integer
    ''' <summary>
    ''' Boleta_Id and Orden_Id are Long, while Pedido_Id and the other ids are Integer. Copying
    ''' either into an Integer overflows once it exceeds 2,147,483,647.
    ''' </summary>
    Private _Boleta_Id As Long
    Private _Orden_Id As Long
    Private _Prov_Id As Integer
    Private _Agencia_Id As Integer
    Private _Usuario_Id As Integer
    ''' <summary>
    ''' The field holds a full Date, so a value with a time of day keeps it. In a new instance it is
    ''' Date.MinValue (January 1 of year 1) until Initialize sets the 1900 value.
    ''' </summary>
    Private _Fecha As Date
    ''' <summary>
    ''' The amounts are Double, which is binary floating point: 0.1 + 0.2 gives 0.30000000000000004.
    ''' Sums of several amounts can therefore differ in the last digits from the same sum done in
    ''' Decimal, and exact equality tests between them can fail.
    ''' </summary>
    Private _Subtotal As Double
    Private _Descuento As Double
    Private _Impuesto As Double
    Private _Total As Double
    ''' <summary>
    ''' A new instance holds Nothing here, not "", until Initialize runs. The setter also accepts
    ''' Nothing, so code reading Estado must allow for Nothing even after a reset.
    ''' </summary>
    Private _Estado As String
    ''' <summary>
    ''' Fecha_Aplica with Usuario_Aplica, and Fecha_Calculo with Usuario_Calculo, are filled as
    ''' pairs. After a reset, each pair holds 1900-01-01 and user 0.
    ''' </summary>
    Private _Fecha_Aplica As Date
    Private _Usuario_Aplica As Integer
    Private _Fecha_Calculo As Date
    Private _Usuario_Calculo As Integer
    Private _Monto_Bonificacion As Double
    Private _Prov_distribuye As Boolean
    ''' <summary>
    ''' Conteo_Tipo, Conteo_Documento and Pedido_Id are separate Integers with no link to each other
    ''' inside this class. All three return to 0 on Initialize.
    ''' </summary>
    Private _Conteo_Tipo As Integer
    Private _Conteo_Documento As Integer
    Private _Pedido_Id As Integer

    Public Property Pedido_Id As Integer
        Get
            Return _Pedido_Id
        End Get
        Set(ByVal value As Integer)
            _Pedido_Id = value
        End Set
    End Property
    Public Property Conteo_Documento As Integer
        Get
            Return _Conteo_Documento
        End Get
        Set(ByVal value As Integer)
            _Conteo_Documento = value
        End Set
    End Property


    Public Property Conteo_Tipo() As Integer
        Get
            Return _Conteo_Tipo
        End Get
        Set(ByVal value As Integer)
            _Conteo_Tipo = value
        End Set
    End Property

    Public Property Emp_Id() As Integer
        Get
            Return _Emp_Id
        End Get
        Set(ByVal value As Integer)
            _Emp_Id = value
        End Set
    End Property

    Public Property Suc_Id() As Integer
        Get
            Return _Suc_Id
        End Get
        Set(ByVal value As Integer)
            _Suc_Id = value
        End Set
    End Property

    Public Property Bodega_Id() As Integer
        Get
            Return _Bodega_Id
        End Get
        Set(ByVal value As Integer)
            _Bodega_Id = value
        End Set
    End Property

    Public Property Boleta_Id() As Long
        Get
            Return _Boleta_Id
        End Get
        Set(ByVal value As Long)
            _Boleta_Id = value
        End Set
    End Property

    Public Property Orden_Id() As Long
        Get
            Return _Orden_Id
        End Get
        Set(ByVal value As Long)
            _Orden_Id = value
        End Set
    End Property
    Public Property Prov_Id() As Integer
        Get
            Return _Prov_Id
        End Get
        Set(ByVal value As Integer)
            _Prov_Id = value
        End Set
    End Property

    Public Property Agencia_Id() As Integer
        Get
            Return _Agencia_Id
        End Get
        Set(ByVal value As Integer)
            _Agencia_Id = value
        End Set
    End Property

    Public Property Usuario_Id() As Integer
        Get
            Return _Usuario_Id
        End Get
        Set(ByVal value As Integer)
            _Usuario_Id = value
        End Set
    End Property

    Public Property Fecha() As Date
        Get
            Return _Fecha
        End Get
        Set(ByVal value As Date)
            _Fecha = value
        End Set
    End Property

    Public Property Subtotal() As Double
        Get
            Return _Subtotal
        End Get
        Set(ByVal value As Double)
            _Subtotal = value
        End Set
    End Property

    Public Property Descuento() As Double
        Get
            Return _Descuento
        End Get
        Set(ByVal value As Double)
            _Descuento = value
        End Set
    End Property

    Public Property Impuesto() As Double
        Get
            Return _Impuesto
        End Get
        Set(ByVal value As Double)
            _Impuesto = value
        End Set
    End Property

    Public Property Total() As Double
        Get
            Return _Total
        End Get
        Set(ByVal value As Double)
            _Total = value
        End Set
    End Property

    Public Property Estado() As String
        Get
            Return _Estado
        End Get
        Set(ByVal value As String)
            _Estado = value
        End Set
    End Property

    Public Property Fecha_Aplica() As Date
        Get
            Return _Fecha_Aplica
        End Get
        Set(ByVal value As Date)
            _Fecha_Aplica = value
        End Set
    End Property
    Public Property Usuario_Aplica() As Integer
        Get
            Return _Usuario_Aplica
        End Get
        Set(ByVal value As Integer)
            _Usuario_Aplica = value
        End Set
    End Property
    Public Property Fecha_Calculo() As Date
        Get
            Return _Fecha_Calculo
        End Get
        Set(ByVal value As Date)
            _Fecha_Calculo = value
        End Set
    End Property
    Public Property Usuario_Calculo() As Integer
        Get
            Return _Usuario_Calculo
        End Get
        Set(ByVal value As Integer)
            _Usuario_Calculo = value
        End Set
    End Property

    Public Property Monto_Bonificacion() As Double
        Get
            Return _Monto_Bonificacion
        End Get
        Set(ByVal value As Double)
            _Monto_Bonificacion = value
        End Set
    End Property
    Public Property Prov_Distribuye() As Boolean
        Get
            Return _Prov_distribuye
        End Get
        Set(ByVal value As Boolean)
            _Prov_distribuye = value
        End Set
    End Property

    ''' <summary>
    ''' Initialize sets the three dates to 1900-01-01 through CDate, which parses the text with the
    ''' current culture at run time. Amounts and ids go to 0, Estado to "" and Prov_Distribuye to
    ''' False.
    ''' </summary>
    Public Sub Initialize()
        ' All 23 fields are assigned in this method, so no value from the slip previously held
        ' survives the call. A field added to the class keeps its old value across a reset unless
        ' it is also assigned here.
        _Emp_Id = 0
        _Suc_Id = 0
        _Bodega_Id = 0
        _Boleta_Id = 0
        _Orden_Id = 0
        _Prov_Id = 0
        _Agencia_Id = 0
        _Usuario_Id = 0
        _Fecha = CDate("1900/01/01")
        _Subtotal = 0.0
        _Descuento = 0.0
        _Impuesto = 0.0
        _Total = 0.0
        _Estado = ""
        ' Each date is parsed on its own, but with the same text and the same culture within one
        ' call, so all three dates end equal.
        _Fecha_Aplica = CDate("1900/01/01")
        _Usuario_Aplica = 0
        _Fecha_Calculo = CDate("1900/01/01")
        _Usuario_Calculo = 0
        ' The Integer literal 0 widens to the Double 0.0, so this amount ends the same as the
        ' other amounts reset above.
        _Monto_Bonificacion = 0
        _Prov_distribuye = False
        _Conteo_Tipo = 0
        _Conteo_Documento = 0
        _Pedido_Id = 0
    End Sub

End Class
End Namespace
