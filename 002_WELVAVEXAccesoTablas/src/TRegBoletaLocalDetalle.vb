' Holds the values of one line of a local receiving slip as a plain record. Each field has a
' read/write property that stores and returns the value with no check, event or calculation.
' Amounts that look derived, such as Costo_Neto, SubTotal_Neto and Total, keep only what the
' caller sets, so the code that fills the record decides whether they agree. Initialize puts every
' field back to a neutral value so one instance can be reused. A new instance that skips
' Initialize keeps VB defaults instead: its strings are Nothing rather than "", and Fecha is
' Date.MinValue rather than 1900-01-01.
Namespace WELVAVEX.AccesoTablas
''' <summary>
''' Record for one line of a local receiving slip. It holds quantities, costs, discounts, taxes and
''' two DataSets of per-line detail.
''' </summary>
Public Class TRegBoletaLocalDetalle
    ''' <summary>
    ''' The Integer keys are 0 both on a new instance and after Initialize, so a 0 here cannot tell
    ''' an unset key from a real key of 0.
    ''' </summary>
    Private _Emp_Id As Integer
    Private _Suc_Id As Integer
    Private _Bodega_Id As Integer
    ''' <summary>
    ''' Long here, while TRegBoletaLocalFact and TRegBoletaExteriorEncabezado declare Boleta_Id as
    ''' Integer. Assigning this value to either of them narrows it and throws OverflowException
    ''' above 2,147,483,647.
    ''' </summary>
    Private _Boleta_Id As Long
    ''' <summary>
    ''' Detalle_Id stays Integer while Boleta_Id is Long, so assigning a Long above 2,147,483,647 to
    ''' Detalle_Id throws OverflowException even where Boleta_Id would hold it.
    ''' </summary>
    Private _Detalle_Id As Integer
    ''' <summary>
    ''' The String fields are Nothing on a new instance and become "" only after Initialize; calling
    ''' Length on Nothing throws NullReferenceException, while "".Length is 0.
    ''' </summary>
    Private _Num_Factura As String
    Private _Art_Nombre As String
    Private _Tipo_Linea As String
    Private _Articulo_Id As String
    ''' <summary>
    ''' Fecha holds Date.MinValue (0001-01-01) on a new instance and 1900-01-01 after Initialize, so
    ''' a check for an unset date has to allow for both cases.
    ''' </summary>
    Private _Fecha As Date
    Private _Transito As Boolean
    ''' <summary>
    ''' Quantities are Double, so fractional amounts are stored as given. Nothing in this class
    ''' rounds them or checks the relation between pedida, entrada, facturada and scaneo.
    ''' </summary>
    Private _Bulto As Double
    Private _Cantidad_Pedida As Double
    Private _Cantidad_Entrada As Double
    Private _Cantidad_Facturada As Double
    Private _Cantidad_Scaneo As Double
    Private _Bonificacion As Double
    ''' <summary>
    ''' Costo_Bruto and Costo_Bruto_Orden are independent values. With Costo_Bruto = 100 and
    ''' Porc_Descuento = 10, Descuento and Costo_Neto still hold whatever was last assigned, because
    ''' no property here applies the percentage.
    ''' </summary>
    Private _Costo_Bruto As Double
    Private _Costo_Bruto_Orden As Double
    ''' <summary>
    ''' Each Porc_ field is kept apart from its amount field (ProntoPago, Descuento, Impuesto);
    ''' changing one leaves the other as it was.
    ''' </summary>
    Private _Porc_ProntoPago As Double
    Private _ProntoPago As Double
    Private _Porc_Descuento As Double
    Private _Descuento As Double
    Private _Descuento_Orden As Double
    Private _Costo_Neto As Double
    Private _Porc_Impuesto As Double
    Private _Impuesto As Double
    Private _Impuesto_Orden As Double
    ''' <summary>
    ''' SubTotal_Bruto, SubTotal_Neto, Gasto, Gasto_Externo and Total are not summed here; a caller
    ''' that changes a cost or tax must set these again or they keep their old values.
    ''' </summary>
    Private _SubTotal_Bruto As Double
    Private _SubTotal_Neto As Double
    Private _Gasto As Double
    Private _Gasto_Externo As Double
    Private _Total As Double
    ''' <summary>
    ''' Costo_Promedio_Inv and Ultimo_Costo_Inv are stored beside the line's own costs and do not
    ''' change when Costo_Neto changes.
    ''' </summary>
    Private _Costo_Promedio_Inv As Double
    Private _Ultimo_Costo_Inv As Double
    ''' <summary>
    ''' Factor_Unidades is 0 after Initialize, so any quantity multiplied by it before it is set
    ''' comes out 0, e.g. 12 × 0 = 0.
    ''' </summary>
    Private _Factor_Unidades As Double
    ''' <summary>
    ''' Pedido_Especial is an Integer, not a Boolean, so it accepts any whole number the caller
    ''' passes.
    ''' </summary>
    Private _Pedido_Especial As Integer
    ''' <summary>
    ''' These fields keep a reference to whatever DataSet is assigned; nothing here copies it.
    ''' Changes made through the caller's reference show up through this record and the other way
    ''' round.
    ''' </summary>
    Private _Descuentos As DataSet
    Private _Impuestos As DataSet
    ''' <summary>
    ''' Articulo_Decimales is only a stored flag; no setter in this class reads it.
    ''' </summary>
    Private _Articulo_Decimales As Boolean
    Private _Monto_Bonificacion As Double
    ''' <summary>
    ''' Bonifica_CalcIV, Bonifica_AfectaCosto and Impuesto_Bonifica are set separately, so a True
    ''' flag does not by itself give Impuesto_Bonifica or any cost a value.
    ''' </summary>
    Private _Bonifica_CalcIV As Boolean
    Private _Bonifica_AfectaCosto As Boolean
    Private _Impuesto_Bonifica As Double
    ''' <summary>
    ''' Articulo_Dias_Vence is a Double and is not tied to Articulo_Vence: it can hold a day count
    ''' while Articulo_Vence is False, and a fractional value such as 1.5 is stored as given.
    ''' </summary>
    Private _Articulo_Aplica_Lote As Boolean
    Private _Articulo_Vence As Boolean
    Private _Articulo_Dias_Vence As Double
    Private _Articulo_Codigo_Principal As String

    ''' <summary>
    ''' The properties are declared in a different order from the fields, but each reads and writes
    ''' only its own backing field, so the order has no effect.
    ''' </summary>
    Public Property Articulo_Codigo_Principal As String
        Get
            Return _Articulo_Codigo_Principal
        End Get
        Set(ByVal value As String)
            _Articulo_Codigo_Principal = value
        End Set
    End Property

    Public Property Articulo_Dias_Vence As Double
        Get
            Return _Articulo_Dias_Vence
        End Get
        Set(ByVal value As Double)
            _Articulo_Dias_Vence = value
        End Set
    End Property
    Public Property Articulo_Vence As Boolean
        Get
            Return _Articulo_Vence
        End Get
        Set(ByVal value As Boolean)
            _Articulo_Vence = value
        End Set
    End Property

    Public Property Emp_Id As Integer
        Get
            Return _Emp_Id
        End Get
        Set(ByVal value As Integer)
            _Emp_Id = value
        End Set
    End Property

    Public Property Suc_Id As Integer
        Get
            Return _Suc_Id
        End Get
        Set(ByVal value As Integer)
            _Suc_Id = value
        End Set
    End Property

    Public Property Bodega_Id As Integer
        Get
            Return _Bodega_Id
        End Get
        Set(ByVal value As Integer)
            _Bodega_Id = value
        End Set
    End Property

    ''' <summary>
    ''' Integer values passed to this setter widen to Long without loss.
    ''' </summary>
    Public Property Boleta_Id As Long
        Get
            Return _Boleta_Id
        End Get
        Set(ByVal value As Long)
            _Boleta_Id = value
        End Set
    End Property

    Public Property Detalle_Id As Integer
        Get
            Return _Detalle_Id
        End Get
        Set(ByVal value As Integer)
            _Detalle_Id = value
        End Set
    End Property

    Public Property Num_Factura As String
        Get
            Return _Num_Factura
        End Get
        Set(ByVal value As String)
            _Num_Factura = value
        End Set
    End Property

    Public Property Art_Nombre As String
        Get
            Return _Art_Nombre
        End Get
        Set(ByVal value As String)
            _Art_Nombre = value
        End Set
    End Property

    Public Property Tipo_Linea As String
        Get
            Return _Tipo_Linea
        End Get
        Set(ByVal value As String)
            _Tipo_Linea = value
        End Set
    End Property

    Public Property Articulo_Id As String
        Get
            Return _Articulo_Id
        End Get
        Set(ByVal value As String)
            _Articulo_Id = value
        End Set
    End Property

    ''' <summary>
    ''' Any Date is accepted here, including Date.MinValue, so the only unset marker the class
    ''' writes itself is the 1900-01-01 from Initialize.
    ''' </summary>
    Public Property Fecha As Date
        Get
            Return _Fecha
        End Get
        Set(ByVal value As Date)
            _Fecha = value
        End Set
    End Property

    Public Property Transito As Boolean
        Get
            Return _Transito
        End Get
        Set(ByVal value As Boolean)
            _Transito = value
        End Set
    End Property

    ''' <summary>
    ''' The Double setters accept negative, NaN and Infinity values without complaint.
    ''' </summary>
    Public Property Bulto As Double
        Get
            Return _Bulto
        End Get
        Set(ByVal value As Double)
            _Bulto = value
        End Set
    End Property

    Public Property Cantidad_Pedida As Double
        Get
            Return _Cantidad_Pedida
        End Get
        Set(ByVal value As Double)
            _Cantidad_Pedida = value
        End Set
    End Property

    Public Property Cantidad_Entrada As Double
        Get
            Return _Cantidad_Entrada
        End Get
        Set(ByVal value As Double)
            _Cantidad_Entrada = value
        End Set
    End Property

    Public Property Cantidad_Scaneo As Double
        Get
            Return _Cantidad_Scaneo
        End Get
        Set(ByVal value As Double)
            _Cantidad_Scaneo = value
        End Set
    End Property

    Public Property Cantidad_Facturada As Double
        Get
            Return _Cantidad_Facturada
        End Get
        Set(ByVal value As Double)
            _Cantidad_Facturada = value
        End Set
    End Property

    Public Property Bonificacion As Double
        Get
            Return _Bonificacion
        End Get
        Set(ByVal value As Double)
            _Bonificacion = value
        End Set
    End Property

    Public Property Costo_Bruto As Double
        Get
            Return _Costo_Bruto
        End Get
        Set(ByVal value As Double)
            _Costo_Bruto = value
        End Set
    End Property
    Public Property Costo_Bruto_Orden As Double
        Get
            Return _Costo_Bruto_Orden
        End Get
        Set(ByVal value As Double)
            _Costo_Bruto_Orden = value
        End Set
    End Property
    Public Property Porc_ProntoPago As Double
        Get
            Return _Porc_ProntoPago
        End Get
        Set(ByVal value As Double)
            _Porc_ProntoPago = value
        End Set
    End Property

    Public Property ProntoPago As Double
        Get
            Return _ProntoPago
        End Get
        Set(ByVal value As Double)
            _ProntoPago = value
        End Set
    End Property
    Public Property Porc_Descuento As Double
        Get
            Return _Porc_Descuento
        End Get
        Set(ByVal value As Double)
            _Porc_Descuento = value
        End Set
    End Property
    Public Property Descuento As Double
        Get
            Return _Descuento
        End Get
        Set(ByVal value As Double)
            _Descuento = value
        End Set
    End Property
    Public Property Descuento_Orden As Double
        Get
            Return _Descuento_Orden
        End Get
        Set(ByVal value As Double)
            _Descuento_Orden = value
        End Set
    End Property

    Public Property Costo_Neto As Double
        Get
            Return _Costo_Neto
        End Get
        Set(ByVal value As Double)
            _Costo_Neto = value
        End Set
    End Property

    Public Property Porc_Impuesto As Double
        Get
            Return _Porc_Impuesto
        End Get
        Set(ByVal value As Double)
            _Porc_Impuesto = value
        End Set
    End Property

    Public Property Impuesto As Double
        Get
            Return _Impuesto
        End Get
        Set(ByVal value As Double)
            _Impuesto = value
        End Set
    End Property
    Public Property Impuesto_Orden As Double
        Get
            Return _Impuesto_Orden
        End Get
        Set(ByVal value As Double)
            _Impuesto_Orden = value
        End Set
    End Property
    Public Property SubTotal_Bruto As Double
        Get
            Return _SubTotal_Bruto
        End Get
        Set(ByVal value As Double)
            _SubTotal_Bruto = value
        End Set
    End Property

    Public Property SubTotal_Neto As Double
        Get
            Return _SubTotal_Neto
        End Get
        Set(ByVal value As Double)
            _SubTotal_Neto = value
        End Set
    End Property

    Public Property Gasto As Double
        Get
            Return _Gasto
        End Get
        Set(ByVal value As Double)
            _Gasto = value
        End Set
    End Property

    Public Property Gasto_Externo As Double
        Get
            Return _Gasto_Externo
        End Get
        Set(ByVal value As Double)
            _Gasto_Externo = value
        End Set
    End Property

    Public Property Total As Double
        Get
            Return _Total
        End Get
        Set(ByVal value As Double)
            _Total = value
        End Set
    End Property

    Public Property Costo_Promedio_Inv As Double
        Get
            Return _Costo_Promedio_Inv
        End Get
        Set(ByVal value As Double)
            _Costo_Promedio_Inv = value
        End Set
    End Property

    Public Property Ultimo_Costo_Inv As Double
        Get
            Return _Ultimo_Costo_Inv
        End Get
        Set(ByVal value As Double)
            _Ultimo_Costo_Inv = value
        End Set
    End Property

    Public Property Factor_Unidades As Double
        Get
            Return _Factor_Unidades
        End Get
        Set(ByVal value As Double)
            _Factor_Unidades = value
        End Set
    End Property
    Public Property Pedido_Especial As Integer
        Get
            Return _Pedido_Especial
        End Get
        Set(ByVal value As Integer)
            _Pedido_Especial = value
        End Set
    End Property

    ''' <summary>
    ''' Returns the stored reference itself. Tables read from it may be modified by any other holder
    ''' of the same DataSet.
    ''' </summary>
    Public Property Descuentos As DataSet
        Get
            Return _Descuentos
        End Get
        Set(ByVal value As DataSet)
            _Descuentos = value
        End Set
    End Property

    ''' <summary>
    ''' Assigning Nothing here is accepted, and it is the value Initialize leaves in place.
    ''' </summary>
    Public Property Impuestos As DataSet
        Get
            Return _Impuestos
        End Get
        Set(ByVal value As DataSet)
            _Impuestos = value
        End Set
    End Property
    Public Property Articulo_Decimales As Boolean
        Get
            Return _Articulo_Decimales
        End Get
        Set(ByVal value As Boolean)
            _Articulo_Decimales = value
        End Set
    End Property

    Public Property Monto_Bonificacion As Double
        Get
            Return _Monto_Bonificacion
        End Get
        Set(ByVal value As Double)
            _Monto_Bonificacion = value
        End Set
    End Property

    Public Property Bonifica_CalcIV As Boolean
        Get
            Return _Bonifica_CalcIV
        End Get
        Set(ByVal value As Boolean)
            _Bonifica_CalcIV = value
        End Set
    End Property

    Public Property Bonifica_AfectaCosto As Boolean
        Get
            Return _Bonifica_AfectaCosto
        End Get
        Set(ByVal value As Boolean)
            _Bonifica_AfectaCosto = value
        End Set
    End Property

    Public Property Impuesto_Bonifica As Double
        Get
            Return _Impuesto_Bonifica
        End Get
        Set(ByVal value As Double)
            _Impuesto_Bonifica = value
        End Set
    End Property
    Public Property Articulo_Aplica_Lote As Boolean
        Get
            Return _Articulo_Aplica_Lote
        End Get
        Set(ByVal value As Boolean)
            _Articulo_Aplica_Lote = value
        End Set
    End Property

    ''' <summary>
    ''' A Sub with no access modifier in a class is Public in VB, so this is callable the same way
    ''' as the Public Initialize methods of the other records.
    ''' </summary>
    Sub Initialize()
        ' The fields are reset in declaration order. None of these assignments reads another
        ' field, so their order does not matter.
        _Emp_Id = 0
        _Suc_Id = 0
        _Bodega_Id = 0
        _Boleta_Id = 0
        _Detalle_Id = 0
        ' Strings go to "" rather than Nothing, so length and comparison calls on them work right
        ' after Initialize.
        _Num_Factura = ""
        _Art_Nombre = ""
        _Tipo_Linea = ""
        _Articulo_Id = ""
        ' The string becomes a Date only through a run-time conversion, which needs Option Strict
        ' Off. Code checking for an unset Fecha after Initialize must compare against 1900-01-01.
        _Fecha = "1900/01/01"
        _Transito = False
        ' Quantities start at 0, the same as a real zero count; there is no separate marker for a
        ' quantity not yet entered.
        _Bulto = 0
        _Cantidad_Pedida = 0
        _Cantidad_Entrada = 0
        _Cantidad_Facturada = 0
        _Cantidad_Scaneo = 0
        _Bonificacion = 0

        ' Every cost, discount and tax amount goes to 0. A later division by any of them yields
        ' Infinity or NaN with Double instead of raising, e.g. 50 / 0 = Infinity and 0 / 0 = NaN.
        _Costo_Bruto = 0
        _Costo_Bruto_Orden = 0
        _Porc_ProntoPago = 0
        _ProntoPago = 0
        _Porc_Descuento = 0
        _Descuento = 0
        _Descuento_Orden = 0
        _Costo_Neto = 0

        _Porc_Impuesto = 0
        _Impuesto = 0
        _Impuesto_Orden = 0

        _SubTotal_Bruto = 0
        _SubTotal_Neto = 0

        _Gasto = 0
        _Gasto_Externo = 0
        _Total = 0

        ' The inventory cost values return to 0 along with the line amounts.
        _Costo_Promedio_Inv = 0
        _Ultimo_Costo_Inv = 0
        _Factor_Unidades = 0
        _Pedido_Especial = 0
        ' Only this record's reference is dropped; no Dispose call is made here. After this,
        ' Descuentos and Impuestos are Nothing, so code reading their Tables must test for Nothing
        ' first.
        _Descuentos = Nothing
        _Impuestos = Nothing
        ' Every Boolean flag returns to False, so a reused instance carries no flag over from its
        ' previous use.
        _Articulo_Decimales = False
        _Monto_Bonificacion = 0
        _Bonifica_CalcIV = False
        _Bonifica_AfectaCosto = False
        _Impuesto_Bonifica = 0
        _Articulo_Aplica_Lote = False
        ' Articulo_Vence and Articulo_Dias_Vence are reset together, to False and 0.
        _Articulo_Vence = False
        _Articulo_Dias_Vence = 0
        ' This is the last field reset; with it, each field declared above has been written once.
        _Articulo_Codigo_Principal = ""


    End Sub

End Class
End Namespace
