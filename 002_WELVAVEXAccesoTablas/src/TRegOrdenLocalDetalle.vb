' Holds one line of detail data, including ids, item data, Integer quantities and Double cost,
' discount, tax and total values, each behind a read/write property that only stores and returns.
' No property derives one value from another: discounts, net cost, tax, subtotals and Total are
' all kept as assigned, so a caller that changes a quantity or a cost must recompute and set the
' dependent values itself. Initialize resets all 31 fields. Until it runs, the three strings are
' Nothing and Fecha is 0001-01-01.
Namespace WELVAVEX.AccesoTablas
Public Class TRegOrdenLocalDetalle
    ''' <summary>
    ''' Four Integer ids. Each is 0 both before and after Initialize.
    ''' </summary>
    Private _Emp_Id As Integer
    Private _Suc_Id As Integer
    Private _Orden_Id As Integer
    Private _Detalle_Id As Integer
    ''' <summary>
    ''' The item id is a String, so leading zeros are kept. Its reset value is "".
    ''' </summary>
    Private _Articulo_Id As String
    Private _Articulo_Nombre As String
    Private _Transito As Boolean
    Private _Fecha As Date
    ''' <summary>
    ''' These quantities are Integer. A Double assigned to them is rounded by Visual Basic's
    ''' conversion rules, so 2.5 becomes 2 and 3.5 becomes 4, and any fraction is lost.
    ''' </summary>
    Private _Bulto As Integer
    Private _Cantidad As Integer
    Private _Cancelado As Integer
    Private _Recibido As Integer
    Private _Sugerido As Integer
    ''' <summary>
    ''' Bonifica is a Double, unlike the other quantity fields, so it can keep a fractional value.
    ''' </summary>
    Private _Bonifica As Double
    ''' <summary>
    ''' Factor_Unitario is an Integer multiplier. This class never applies it to Cantidad or to any
    ''' cost.
    ''' </summary>
    Private _Factor_Unitario As Integer
    ''' <summary>
    ''' Each cost, percentage, discount, prompt-payment and tax value below stands alone. For
    ''' example, setting Porc_Descuento to 10 leaves Descuento, Costo_Neto and Total exactly as they
    ''' were.
    ''' </summary>
    Private _Costo_Bruto As Double
    Private _Porc_Descuento As Double
    Private _Descuento As Double
    Private _Porc_ProntoPago As Double
    Private _ProntoPago As Double
    Private _Costo_Neto As Double
    Private _Porc_Impuesto As Double
    Private _Impuesto As Double
    ''' <summary>
    ''' The gross subtotal, net subtotal and Total are stored values, not sums computed over this
    ''' object's fields.
    ''' </summary>
    Private _SubTotal_Bruto As Double
    Private _SubTotal_Neto As Double
    Private _Total As Double
    Private _Estado As String
    ''' <summary>
    ''' These two fields are exposed as Costo_Actual and Ultimo_Costo, where the property names
    ''' carry an underscore that the field names lack, so search for both spellings when tracing
    ''' them.
    ''' </summary>
    Private _CostoActual As Double
    Private _UltimoCosto As Double
    ''' <summary>
    ''' Gasto and Monto_Bonificacion are independent Double amounts. Neither one feeds into Total
    ''' here.
    ''' </summary>
    Private _Gasto As Double
    Private _Monto_Bonificacion As Double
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


    Public Property Orden_Id() As Integer
        Get
            Return _Orden_Id
        End Get
        Set(value As Integer)
            _Orden_Id = value
        End Set
    End Property


    Public Property Detalle_Id() As Integer
        Get
            Return _Detalle_Id
        End Get
        Set(value As Integer)
            _Detalle_Id = value
        End Set
    End Property


    Public Property Articulo_Id() As String
        Get
            Return _Articulo_Id
        End Get
        Set(value As String)
            _Articulo_Id = value
        End Set
    End Property


    Public Property Articulo_Nombre() As String
        Get
            Return _Articulo_Nombre
        End Get
        Set(value As String)
            _Articulo_Nombre = value
        End Set
    End Property

    Public Property Transito() As Boolean
        Get
            Return _Transito
        End Get
        Set(value As Boolean)
            _Transito = value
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

    Public Property Bulto() As Integer
        Get
            Return _Bulto
        End Get
        Set(value As Integer)
            _Bulto = value
        End Set
    End Property

    Public Property Cantidad() As Integer
        Get
            Return _Cantidad
        End Get
        Set(value As Integer)
            _Cantidad = value
        End Set
    End Property

    Public Property Cancelado() As Integer
        Get
            Return _Cancelado
        End Get
        Set(value As Integer)
            _Cancelado = value
        End Set
    End Property

    Public Property Recibido() As Integer
        Get
            Return _Recibido
        End Get
        Set(value As Integer)
            _Recibido = value
        End Set
    End Property

    Public Property Sugerido() As Integer
        Get
            Return _Sugerido
        End Get
        Set(value As Integer)
            _Sugerido = value
        End Set
    End Property

    Public Property Bonifica() As Double
        Get
            Return _Bonifica
        End Get
        Set(value As Double)
            _Bonifica = value
        End Set
    End Property

    Public Property Factor_Unitario() As Integer
        Get
            Return _Factor_Unitario
        End Get
        Set(value As Integer)
            _Factor_Unitario = value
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

    Public Property Porc_Descuento() As Double
        Get
            Return _Porc_Descuento
        End Get
        Set(value As Double)
            _Porc_Descuento = value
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

    Public Property Porc_ProntoPago() As Double
        Get
            Return _Porc_ProntoPago
        End Get
        Set(value As Double)
            _Porc_ProntoPago = value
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

    Public Property Costo_Neto() As Double
        Get
            Return _Costo_Neto
        End Get
        Set(value As Double)
            _Costo_Neto = value
        End Set
    End Property

    Public Property Porc_Impuesto() As Double
        Get
            Return _Porc_Impuesto
        End Get
        Set(value As Double)
            _Porc_Impuesto = value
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
    Public Property SubTotal_Bruto() As Double
        Get
            Return _SubTotal_Bruto
        End Get
        Set(value As Double)
            _SubTotal_Bruto = value
        End Set
    End Property
    Public Property SubTotal_Neto() As Double
        Get
            Return _SubTotal_Neto
        End Get
        Set(value As Double)
            _SubTotal_Neto = value
        End Set
    End Property


    Public Property Total() As Double
        Get
            Return _Total
        End Get
        Set(value As Double)
            _Total = value
        End Set
    End Property

    Public Property Estado() As String
        Get
            Return _Estado
        End Get
        Set(value As String)
            _Estado = value
        End Set
    End Property

    Public Property Costo_Actual() As Double
        Get
            Return _CostoActual
        End Get
        Set(value As Double)
            _CostoActual = value
        End Set
    End Property

    Public Property Ultimo_Costo() As Double
        Get
            Return _UltimoCosto
        End Get
        Set(value As Double)
            _UltimoCosto = value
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

    ''' <summary>
    ''' Resets all 31 fields, numbers to 0, strings to "", Transito to False and Fecha to
    ''' 1900-01-01, so a reused line keeps no amounts from a previous line.
    ''' </summary>
    Public Sub Initialize()
        _Emp_Id = 0
        _Suc_Id = 0
        _Orden_Id = 0
        _Detalle_Id = 0
        _Articulo_Id = ""
        _Articulo_Nombre = ""
        _Transito = False
        ' The literal is converted implicitly to a Date at midnight on 1 January 1900, the same
        ' reset value used by the other classes in this namespace.
        _Fecha = "1900/01/01"
        _Bulto = 0
        _Cantidad = 0
        _Cancelado = 0
        _Recibido = 0
        _Sugerido = 0
        _Bonifica = 0
        _Factor_Unitario = 0
        _Costo_Bruto = 0
        _Porc_Descuento = 0
        _Descuento = 0
        _Porc_ProntoPago = 0
        _ProntoPago = 0
        _Costo_Neto = 0
        _Porc_Impuesto = 0
        _Impuesto = 0
        _SubTotal_Bruto = 0
        _SubTotal_Neto = 0
        _Total = 0
        _Estado = ""
        _CostoActual = 0
        _UltimoCosto = 0
        _Gasto = 0
        _Monto_Bonificacion = 0
    End Sub

End Class
End Namespace
