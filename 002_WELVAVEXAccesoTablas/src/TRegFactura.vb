' Defines two data records used when building an invoice: TRegFactura holds one invoice's ids,
' customer data, totals, payment amounts, tax-resolution data and electronic-document data, and
' TRegFacturaDescuento holds one discount rule. Neither class computes or checks anything. Every
' value is stored as set and read back unchanged, and the DataSet and DataTable values are kept as
' the references callers pass in. TRegFactura has no constructor, so a caller must call Initialize
' before filling an instance and again before reusing it, while TRegFacturaDescuento sets its
' defaults in its constructor. Several TRegFactura properties are alternate names over the same
' fields, so writing either name changes both.
Namespace WELVAVEX.AccesoTablas
''' <summary>
''' Data holder for one sales invoice. Every property reads and writes its backing field with no
''' validation, so negative amounts, Nothing strings and any date are stored exactly as given. Only
''' _Error has an initializer; every other field gets its working default from Initialize.
''' </summary>
Public Class TRegFactura
    ''' <summary>
    ''' The ids from here to _Afiliado_Id are plain numbers, with no link to each other or to any
    ''' table. Initialize resets each one to 0 except _TipoDoc_id. After a reset, an unfilled id
    ''' reads 0 and cannot be told apart from a real id of 0.
    ''' </summary>
    Private _Emp_Id As Integer
    ''' <summary>
    ''' Declared with the full namespace path, while the property and Initialize write just
    ''' TTipoDoc. Inside this namespace both name the same enum, so no conversion happens between
    ''' them.
    ''' </summary>
    Private _TipoDoc_id As WELVAVEX.AccesoTablas.TTipoDoc
    Private _Suc_Id As Integer
    Private _Caja_Id As Integer
    Private _Factura_Id As Long
    Private _Tipo_Id As Integer
    Private _SubDoc_id As Integer
    Private _Bodega_Id As Integer
    Private _Cliente_Id As Integer
    Private _Afiliado_Id As Integer
    ''' <summary>
    ''' Text fields like this one are Nothing on a new instance and "" after Initialize. In Visual
    ''' Basic, value = "" is True for both cases. Calling Trim or Length on the Nothing case throws
    ''' NullReferenceException, though, so code that may get an instance that never went through
    ''' Initialize should test with String.IsNullOrEmpty.
    ''' </summary>
    Private _Afiliado_CodigoInterno As String
    Private _Afiliado_Nombre As String
    Private _Afiliado_Parentesco As String
    ''' <summary>
    ''' Cliente, Cliente_Telefono, Cliente_Cedula and Cliente_Direccion are kept apart from the
    ''' Identificacion_ fields further down. Setting Cliente does not fill Identificacion_Nombre,
    ''' and setting Identificacion_Nombre does not fill Cliente.
    ''' </summary>
    Private _Cliente As String
    Private _Cliente_Telefono As String
    Private _Cliente_Cedula As String
    Private _Cliente_Direccion As String
    Private _Cliente_Plazo As Integer
    Private _Cliente_Precio As Integer
    Private _Cliente_DUI As String
    ''' <summary>
    ''' _Usuario_Id and _Usuario, like _Vendedor_Id and _Vendedor, are separate fields. Changing the
    ''' id does not update the text, so a caller must set both together.
    ''' </summary>
    Private _Usuario_Id As Integer
    Private _Usuario As String
    Private _Operacion_id As Integer
    Private _Cierre_id As Integer
    Private _Vendedor_Id as Integer
    Private _Vendedor As String
    ''' <summary>
    ''' Dates keep whatever time of day the caller supplies, and nothing here strips it. A Fecha of
    ''' 10:30 on some day does not equal midnight of that day in a direct comparison.
    ''' </summary>
    Private _Fecha As Date
    ''' <summary>
    ''' Double, so fractional counts such as 2.5 are stored as given. Initialize resets it to 0.
    ''' </summary>
    Private _Articulos As Double
    Private _Puntos As Decimal
    ''' <summary>
    ''' Money amounts from here on are Double, so sums carry binary rounding. For example, 0.1 + 0.2
    ''' gives 0.30000000000000004, not 0.3. Compare totals with a tolerance or after rounding.
    ''' Puntos and FP_Puntos are Decimal and keep exact decimal values, so mixing them with these
    ''' fields needs an explicit conversion under Option Strict On.
    ''' </summary>
    Private _Costo As Double
    Private _Exento As Double
    Private _Exento_Bruto As Double
    Private _Gravado As Double
    Private _Gravado_Bruto As Double
    Private _Subtotal As Double
    Private _Descuento As Double
    Private _Servicio As Double
    Private _Costo_Bonificacion As Double
    Private _Impuesto As Double
    Private _Gasto As Double
    ''' <summary>
    ''' _Total_Sin_Redondeo, _Redondeo and _Total are three separate values. No member here derives
    ''' any of them from the others, so keeping them consistent is the caller's job.
    ''' </summary>
    Private _Total_Sin_Redondeo As Double
    Private _Redondeo As Double
    Private _Total As Double
    ''' <summary>
    ''' _AcumMonedero and _FP_Monedero are different fields, and this class never adds one to the
    ''' other or subtracts one from the other.
    ''' </summary>
    Private _AcumMonedero As Double
    Private _MonederoTarj_id As String
    ''' <summary>
    ''' Boolean fields are already False on a new instance, so for this flag Initialize only matters
    ''' when an instance is reused.
    ''' </summary>
    Private _OnLine As Boolean
    Private _Saldo As Double
    ''' <summary>
    ''' No scale is fixed here, so nothing decides whether a stored 10 or 0.10 is meant.
    ''' </summary>
    Private _Porc_Desc_Global As Double
    ''' <summary>
    ''' Each FP_ field holds the amount for one payment method. This class does not check that their
    ''' sum matches Total or any other amount.
    ''' </summary>
    Private _FP_Efectivo As Double 'Forma de pago en efectivo
    Private _FP_Tarjeta As Double
    Private _FP_Cheque As Double
    Private _FP_Monedero As Double
    Private _FP_CoPago As Double
    Private _FP_NotaCredito As Double
    Private _FP_Cupon As Double
    Private _FP_Puntos As Decimal
    Private _FP_Apartado As Double
    Private _Vencimiento As Date
    Private _Factura_Devolucion As String
    Private _Detalle As DataSet
    Private _PreFactura_id As Integer
    Private _PreFactura_Fecha As Date
    Private _Transporte As Boolean
    Private _Pedido_Id As Integer
    Private _NumeroFactura As String
    Private _Transporte_Fecha As Date
    Private _Recibo_Id As Integer
    ''' <summary>
    ''' _Monto_Saldo is separate from _Saldo above. Both are Double and reset to 0, and neither is
    ''' derived from the other or from Total.
    ''' </summary>
    Private _Monto_Saldo As Double
    Private _Monto_Cancelado As Double
    Private _CF_Tarjeta_Id As String
    Private _Factura_Cambio_Efectivo As Double
    Private _Factura_Cupones As Integer
    Private _SubDoc_Nombre As String
    Private _Factura_Origen As String
    Private _Servicios As DataTable
    Private _Pendiente_Entrega as DataTable
    ''' <summary>
    ''' _Fecha_Vence and _Vencimiento are two separate Date fields, both reset to 1/1/1900. Setting
    ''' one leaves the other at its previous value.
    ''' </summary>
    Private _Fecha_Vence As Date
    Private _Nota_Encabezado As String
    Private _Nota_Pie As String
    Private _Factura_Devolucion_Efectivo As Boolean
    ''' <summary>
    ''' Integer status. _Factura_Estado below is a separate String, and neither is set from the
    ''' other.
    ''' </summary>
    Private _Estado As Integer
    Private _Mov_Id As Integer
    Private _Unidad_Simbolo As String
    Private _Factura_Clase As Integer
    ''' <summary>
    ''' _Apartado_Id (Long) is separate from _FP_Apartado (Double), so setting the id sets no
    ''' amount.
    ''' </summary>
    Private _Apartado_Id As Long
    Private _Factura_Numero As Long
    Private _Preventa_Numero As String
    ''' <summary>
    ''' The resolution fields from here to _Resol_Tipo_Comprobante, together with
    ''' _Resol_Fec_Vencimiento, are stored as given. Nothing checks them against each other or
    ''' against any other field.
    ''' </summary>
    Private _Serie_id As String
    Private _Resol_id As String
    Private _Resol_Fecha As Date
    Private _Resol_Doc_Inicio As Long
    Private _Resol_Doc_Final As Long
    Private _Resol_Tipo_Comprobante As String
    ''' <summary>
    ''' _Identificacion_Id is a String separate from _Identificacion_FE_Id further down. Each is set
    ''' and reset on its own.
    ''' </summary>
    Private _Identificacion_Id As String
    Private _Identificacion_Nombre As String
    Private _Identificacion_Direccion As String
    Private _Factura_Estado As String
    ''' <summary>
    ''' _Caja_Devolucion, _Factura_Devolucion_Numero, _Factura_Serie_id and
    ''' _Factura_Devolucion_Fecha are independent of _Caja_Id, _Factura_Numero, _Serie_id and
    ''' _Fecha. Filling one group never copies values into the other.
    ''' </summary>
    Private _Caja_Devolucion As Integer
    Private _Factura_Devolucion_Numero As Long
    Private _Factura_Serie_id As String
    Private _Factura_Devolucion_Fecha As Date
    Private _Numero_CAI As String
    Private _MsgError As String
    Private _Resol_Fec_Vencimiento As Date
    Private _Identificacion_FE_Id As String
    ''' <summary>
    ''' The strings from here to _Factura_Codigo_SubDocInterfaz_FE, and
    ''' _Factura_Electronica_Devolucion, have no format or length check. Any content is stored as
    ''' given.
    ''' </summary>
    Private _SubDoc_Tipo_Consecutivo As String
    Private _Factura_Folio_Electronico As String
    Private _Factura_Clave_Numerica As String
    Private _Factura_Codigo_SubDocInterfaz_FE As String
    Private _TipoDoc_Nombre As String
    Private _Bitacora_FE_Id As Long
    Private _Factura_Electronica_Devolucion As String

    Private _Receptor_Id As Long

    ''' <summary>
    ''' The only field with an initializer, so Mensaje_Error is "" on a fresh instance. All other
    ''' strings stay Nothing until Initialize runs.
    ''' </summary>
    Private _Error As String = ""
    ''' <summary>
    ''' _Factura_Correo is separate from the auto-implemented Identificacion_Correo and
    ''' Identificacion_Correo_CC below. Initialize resets only this one.
    ''' </summary>
    Private _Factura_Correo As String
    ''' <summary>
    ''' Each of these five exoneration fields backs two properties: a Factura_Exonera_ name, and an
    ''' Exonera_ alias near the end of the class. A write through either name is seen through both.
    ''' </summary>
    Private _Factura_Exonera_Tipo as String
    Private _Factura_Exonera_NumDoc As String
    Private _Factura_Exonera_Nombre As String
    Private _Factura_Exonera_Fecha As Date
    Private _Factura_Exonera_Porcentaje As Double
    ''' <summary>
    ''' The three payment amounts from here follow the same rules as the FP_ fields above: Double, 0
    ''' after Initialize, and never checked against Total.
    ''' </summary>
    Private _FP_GiftCard As Double
    Private _FP_Transferencia As Double
    Private _FP_Otra As Double

    ''' <summary>
    ''' Double, reset to 0 by Initialize. No member here computes it from Servicios or Impuesto.
    ''' </summary>
    Private _Servicios_Impuesto_Devuelto As Double


    ''' <summary>
    ''' Each explicit property from here to Servicios_Impuesto_Devuelto is a direct get and set over
    ''' its own field. None raises an event or touches another field.
    ''' </summary>
    Public Property Emp_Id() As Integer
        Get
            Return _Emp_Id
        End Get
        Set(ByVal value As Integer)
            _Emp_Id = value
        End Set
    End Property
    ''' <summary>
    ''' The only id typed as an enum. Before Initialize it holds the enum's zero value, whether or
    ''' not that value is a named member. After Initialize it is Factura_Credito.
    ''' </summary>
    Public Property TipoDoc_id() As TTipoDoc
        Get
            Return _TipoDoc_id
        End Get
        Set(ByVal value As TTipoDoc)
            _TipoDoc_id = value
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
    Public Property Caja_Id() As Integer
        Get
            Return _Caja_Id
        End Get
        Set(ByVal value As Integer)
            _Caja_Id = value
        End Set
    End Property
    ''' <summary>
    ''' Long, like Apartado_Id, Factura_Numero, Bitacora_FE_Id and Receptor_Id, while most other ids
    ''' are Integer. Converting a value above 2,147,483,647 to Integer with CInt throws an
    ''' OverflowException.
    ''' </summary>
    Public Property Factura_Id() As Long
        Get
            Return _Factura_Id
        End Get
        Set(ByVal value As Long)
            _Factura_Id = value
        End Set
    End Property
    Public Property Tipo_Id() As Integer
        Get
            Return _Tipo_Id
        End Get
        Set(ByVal value As Integer)
            _Tipo_Id = value
        End Set
    End Property
    Public Property SubDoc_id() As Integer
        Get
            Return _SubDoc_id
        End Get
        Set(ByVal value As Integer)
            _SubDoc_id = value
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
    Public Property Cliente_Id() As Integer
        Get
            Return _Cliente_Id
        End Get
        Set(ByVal value As Integer)
            _Cliente_Id = value
        End Set
    End Property
    Public Property Afiliado_Id() As Integer
        Get
            Return _Afiliado_Id
        End Get
        Set(ByVal value As Integer)
            _Afiliado_Id = value
        End Set
    End Property
    Public Property Afiliado_Nombre() As String
        Get
            Return _Afiliado_Nombre
        End Get
        Set(ByVal value As String)
            _Afiliado_Nombre = value
        End Set
    End Property
    Public Property Afiliado_Parentesco() As String
        Get
            Return _Afiliado_Parentesco
        End Get
        Set(ByVal value As String)
            _Afiliado_Parentesco = value
        End Set
    End Property

    Public Property Afiliado_CodigoInterno() As String
        Get
            Return _Afiliado_CodigoInterno
        End Get
        Set(ByVal value As String)
            _Afiliado_CodigoInterno = value
        End Set
    End Property

    Public Property Operacion_id() As Integer
        Get
            Return _Operacion_id
        End Get
        Set(ByVal value As Integer)
            _Operacion_id = value
        End Set
    End Property
    Public Property Cierre_id() As Integer
        Get
            Return _Cierre_id
        End Get
        Set(ByVal value As Integer)
            _Cierre_id = value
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
    Public Property Vendedor_Id() As Integer
        Get
            Return _Vendedor_Id
        End Get
        Set(ByVal value As Integer)
            _Vendedor_Id = value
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
    Public Property Articulos() As Double
        Get
            Return _Articulos
        End Get
        Set(ByVal value As Double)
            _Articulos = value
        End Set
    End Property
    Public Property Cliente() As String
        Get
            Return _Cliente
        End Get
        Set(ByVal value As String)
            _Cliente = value
        End Set
    End Property
    Public Property Cliente_Telefono() As String
        Get
            Return _Cliente_Telefono
        End Get
        Set(ByVal value As String)
            _Cliente_Telefono = value
        End Set
    End Property
    Public Property Cliente_Cedula() As String
        Get
            Return _Cliente_Cedula
        End Get
        Set(ByVal value As String)
            _Cliente_Cedula = value
        End Set
    End Property

    Public Property Cliente_Direccion() As String
        Get
            Return _Cliente_Direccion
        End Get
        Set(ByVal value As String)
            _Cliente_Direccion = value
        End Set
    End Property
    Public Property Cliente_Plazo() As Integer
        Get
            Return _Cliente_Plazo
        End Get
        Set(ByVal value As Integer)
            _Cliente_Plazo = value
        End Set
    End Property
    Public Property Cliente_Precio() As Integer
        Get
            Return _Cliente_Precio
        End Get
        Set(ByVal value As Integer)
            _Cliente_Precio = value
        End Set
    End Property
    Public Property Cliente_DUI() As String
        Get
            Return _Cliente_DUI
        End Get
        Set(ByVal value As String)
            _Cliente_DUI = value
        End Set
    End Property

    Public Property Vendedor() As String
        Get
            Return _Vendedor
        End Get
        Set(ByVal value As String)
            _Vendedor = value
        End Set
    End Property

    Public Property Usuario() As String
        Get
            Return _Usuario
        End Get
        Set(ByVal value As String)
            _Usuario = value
        End Set
    End Property
    Public Property Puntos() As Decimal
        Get
            Return _Puntos
        End Get
        Set(ByVal value As Decimal)
            _Puntos = value
        End Set
    End Property
    Public Property Costo() As Double
        Get
            Return _Costo
        End Get
        Set(ByVal value As Double)
            _Costo = value
        End Set
    End Property
    Public Property Exento() As Double
        Get
            Return _Exento
        End Get
        Set(ByVal value As Double)
            _Exento = value
        End Set
    End Property
    Public Property Exento_Bruto() As Double
        Get
            Return _Exento_Bruto
        End Get
        Set(ByVal value As Double)
            _Exento_Bruto = value
        End Set
    End Property
    Public Property Gravado() As Double
        Get
            Return _Gravado
        End Get
        Set(ByVal value As Double)
            _Gravado = value
        End Set
    End Property
    Public Property Gravado_Bruto() As Double
        Get
            Return _Gravado_Bruto
        End Get
        Set(ByVal value As Double)
            _Gravado_Bruto = value
        End Set
    End Property
    ''' <summary>
    ''' Subtotal is not derived from Gravado, Exento, Descuento or Impuesto. The caller sets each of
    ''' them, and each reads back exactly as stored.
    ''' </summary>
    Public Property Subtotal() As Double
        Get
            Return _Subtotal
        End Get
        Set(ByVal value As Double)
            _Subtotal = value
        End Set
    End Property
    ''' <summary>
    ''' Separate from the auto-implemented Descuento_Gravado and Descuento_Exento below, and only
    ''' this one is reset by Initialize.
    ''' </summary>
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
    Public Property Gasto() As Double
        Get
            Return _Gasto
        End Get
        Set(ByVal value As Double)
            _Gasto = value
        End Set
    End Property
    ''' <summary>
    ''' Example: setting Total_Sin_Redondeo = 99.97 and Redondeo = 0.03 does not make Total 100.
    ''' Total still returns its last stored value, which is 0 after Initialize, until the caller
    ''' assigns 100 itself.
    ''' </summary>
    Public Property Total_Sin_Redondeo() As Double
        Get
            Return _Total_Sin_Redondeo
        End Get
        Set(ByVal value As Double)
            _Total_Sin_Redondeo = value
        End Set
    End Property
    Public Property Redondeo() As Double
        Get
            Return _Redondeo
        End Get
        Set(ByVal value As Double)
            _Redondeo = value
        End Set
    End Property
    Public Property Servicio() As Double
        Get
            Return _Servicio
        End Get
        Set(ByVal value As Double)
            _Servicio = value
        End Set
    End Property
    ''' <summary>
    ''' Same reference handling as Detalle. Initialize sets it to Nothing, so check before reading
    ''' rows.
    ''' </summary>
    Public Property Servicios() As DataTable
        Get
            Return _Servicios
        End Get
        Set(ByVal value As DataTable)
            _Servicios = value
        End Set
    End Property
    ''' <summary>
    ''' Same reference handling as Servicios. Initialize sets it to Nothing, together with Detalle
    ''' and Servicios, so check before reading rows.
    ''' </summary>
    Public Property Pendiente_Entrega() As DataTable
        Get
            Return _Pendiente_Entrega
        End Get
        Set(ByVal value As DataTable)
            _Pendiente_Entrega = value
        End Set
    End Property
    Public Property Costo_Bonificacion() As Double
        Get
            Return _Costo_Bonificacion
        End Get
        Set(value As Double)
            _Costo_Bonificacion = value
        End Set
    End Property
    ''' <summary>
    ''' Returns only what was last assigned. Setting Subtotal, Impuesto or any FP_ amount afterward
    ''' leaves it unchanged.
    ''' </summary>
    Public Property Total() As Double
        Get
            Return _Total
        End Get
        Set(ByVal value As Double)
            _Total = value
        End Set
    End Property
    Public Property AcumMonedero() As Double
        Get
            Return _AcumMonedero
        End Get
        Set(ByVal value As Double)
            _AcumMonedero = value
        End Set
    End Property
    Public Property MonederoTarj_id() As String
        Get
            Return _MonederoTarj_id
        End Get
        Set(ByVal value As String)
            _MonederoTarj_id = value
        End Set
    End Property
    Public Property OnLine() As Boolean
        Get
            Return _OnLine
        End Get
        Set(ByVal value As Boolean)
            _OnLine = value
        End Set
    End Property
    ''' <summary>
    ''' Example: for a Total of 100 paid with 60 in cash and 40 by card, the caller sets FP_Efectivo
    ''' = 60 and FP_Tarjeta = 40. The class accepts the pair even if they add up to 90 or 110.
    ''' </summary>
    Public Property FP_Efectivo() As Double
        Get
            Return _FP_Efectivo
        End Get
        Set(ByVal value As Double)
            _FP_Efectivo = value
        End Set
    End Property
    Public Property FP_Tarjeta() As Double
        Get
            Return _FP_Tarjeta
        End Get
        Set(ByVal value As Double)
            _FP_Tarjeta = value
        End Set
    End Property
    Public Property FP_Cheque() As Double
        Get
            Return _FP_Cheque
        End Get
        Set(ByVal value As Double)
            _FP_Cheque = value
        End Set
    End Property
    Public Property FP_Monedero() As Double
        Get
            Return _FP_Monedero
        End Get
        Set(ByVal value As Double)
            _FP_Monedero = value
        End Set
    End Property
    Public Property FP_CoPago() As Double
        Get
            Return _FP_CoPago
        End Get
        Set(ByVal value As Double)
            _FP_CoPago = value
        End Set
    End Property
    Public Property FP_NotaCredito() As Double
        Get
            Return _FP_NotaCredito
        End Get
        Set(ByVal value As Double)
            _FP_NotaCredito = value
        End Set
    End Property
    Public Property FP_Cupon() As Double
        Get
            Return _FP_Cupon
        End Get
        Set(ByVal value As Double)
            _FP_Cupon = value
        End Set
    End Property
    Public Property FP_Puntos() As Decimal
        Get
            Return _FP_Puntos
        End Get
        Set(ByVal value As Decimal)
            _FP_Puntos = value
        End Set
    End Property
    Public Property FP_Apartado() As Double
        Get
            Return _FP_Apartado
        End Get
        Set(value As Double)
            _FP_Apartado = value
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
    ''' <summary>
    ''' Changing this value does not recompute Descuento, Subtotal or Total, which keep their stored
    ''' values.
    ''' </summary>
    Public Property Porc_Desc_Global() As Double
        Get
            Return _Porc_Desc_Global
        End Get
        Set(value As Double)
            _Porc_Desc_Global = value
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
    ''' <summary>
    ''' Spelled Prefactura_Fecha, while the id property is PreFactura_id. Visual Basic names are
    ''' case-insensitive, but callers written in a case-sensitive language such as C# must use this
    ''' exact casing.
    ''' </summary>
    Public Property Prefactura_Fecha() As Date
        Get
            Return _PreFactura_Fecha
        End Get
        Set(value As Date)
            _PreFactura_Fecha = value
        End Set
    End Property
    ''' <summary>
    ''' A String. Factura_Devolucion_Numero is a Long and Factura_Electronica_Devolucion is another
    ''' String, and the three are set independently.
    ''' </summary>
    Public Property Factura_Devolucion() As String
        Get
            Return _Factura_Devolucion
        End Get
        Set(value As String)
            _Factura_Devolucion = value
        End Set
    End Property
    ''' <summary>
    ''' The getter returns the stored DataSet object itself, and the setter stores the reference it
    ''' receives. Changes made through either reference show up in this invoice's detail. Initialize
    ''' sets it to Nothing, so readers must check for Nothing before using its tables.
    ''' </summary>
    Public Property Detalle() As DataSet
        Get
            Return _Detalle
        End Get
        Set(value As DataSet)
            _Detalle = value
        End Set
    End Property
    Public Property PreFactura_id() As Integer
        Get
            Return _PreFactura_id
        End Get
        Set(value As Integer)
            _PreFactura_id = value
        End Set
    End Property
    ''' <summary>
    ''' Transporte and Transporte_Fecha are independent. Setting the flag to True sets no date, and
    ''' the date stays 1/1/1900 after Initialize.
    ''' </summary>
    Public Property Transporte() As Boolean
        Get
            Return _Transporte
        End Get
        Set(value As Boolean)
            _Transporte = value
        End Set
    End Property
    Public Property Nota_Encabezado() As String
        Get
            Return _Nota_Encabezado
        End Get
        Set(value As String)
            _Nota_Encabezado = value
        End Set
    End Property
    Public Property Nota_Pie() As String
        Get
            Return _Nota_Pie
        End Get
        Set(value As String)
            _Nota_Pie = value
        End Set
    End Property
    Public Property Pedido_Id() As Integer
        Get
            Return _Pedido_Id
        End Get
        Set(value As Integer)
            _Pedido_Id = value
        End Set
    End Property
    Public Property NumeroFactura() As String
        Get
            Return _NumeroFactura
        End Get
        Set(value As String)
            _NumeroFactura = value
        End Set
    End Property
    Public Property Recibo_Id() As Integer
        Get
            Return _Recibo_Id
        End Get
        Set(value As Integer)
            _Recibo_Id = value
        End Set
    End Property
    Public Property Monto_Saldo() As Double
        Get
            Return _Monto_Saldo
        End Get
        Set(value As Double)
            _Monto_Saldo = value
        End Set
    End Property
    Public Property Monto_Cancelado() As Double
        Get
            Return _Monto_Cancelado
        End Get
        Set(value As Double)
            _Monto_Cancelado = value
        End Set
    End Property
    Public Property Transporte_Fecha() As Date
        Get
            Return _Transporte_Fecha
        End Get
        Set(value As Date)
            _Transporte_Fecha = value
        End Set
    End Property
    Public Property CF_Tarjeta_Id() As String
        Get
            Return _CF_Tarjeta_Id
        End Get
        Set(value As String)
            _CF_Tarjeta_Id = value
        End Set
    End Property
    ''' <summary>
    ''' Stored as given and never derived from the payment amounts. For example, FP_Efectivo = 120
    ''' with Total = 100 leaves this at its last value unless the caller assigns 20.
    ''' </summary>
    Public Property Factura_Cambio_Efectivo() As Double
        Get
            Return _Factura_Cambio_Efectivo
        End Get
        Set(value As Double)
            _Factura_Cambio_Efectivo = value
        End Set
    End Property
    ''' <summary>
    ''' An Integer count, separate from the Double FP_Cupon amount. Neither updates the other.
    ''' </summary>
    Public Property Factura_Cupones() As Integer
        Get
            Return _Factura_Cupones
        End Get
        Set(value As Integer)
            _Factura_Cupones = value
        End Set
    End Property
    Public Property SubDoc_Nombre() As String
        Get
            Return _SubDoc_Nombre
        End Get
        Set(value As String)
            _SubDoc_Nombre = value
        End Set
    End Property
    Public Property Factura_Origen() As String
        Get
            Return _Factura_Origen
        End Get
        Set(value As String)
            _Factura_Origen = value
        End Set
    End Property
    Public Property Fecha_Vence() As Date
        Get
            Return _Fecha_Vence
        End Get
        Set(value As Date)
            _Fecha_Vence = value
        End Set
    End Property

    Public Property Factura_Devolucion_Efectivo() As Boolean
        Get
            Return _Factura_Devolucion_Efectivo
        End Get
        Set(value As Boolean)
            _Factura_Devolucion_Efectivo = value
        End Set
    End Property
    Public Property Estado() As Integer
        Get
            Return _Estado
        End Get
        Set(value As Integer)
            _Estado = value
        End Set
    End Property
    Public Property Mov_Id() As Integer
        Get
            Return _Mov_Id
        End Get
        Set(value As Integer)
            _Mov_Id = value
        End Set
    End Property
    Public Property Unidad_Simbolo() As String
        Get
            Return _Unidad_Simbolo
        End Get
        Set(value As String)
            _Unidad_Simbolo = value
        End Set
    End Property
    Public Property Factura_Clase() As Integer
        Get
            Return _Factura_Clase
        End Get
        Set(value As Integer)
            _Factura_Clase = value
        End Set
    End Property
    Public Property Apartado_Id() As Long
        Get
            Return _Apartado_Id
        End Get
        Set(value As Long)
            _Apartado_Id = value
        End Set
    End Property
    ''' <summary>
    ''' A Long, kept apart from the String NumeroFactura. Setting Factura_Numero = 125 after
    ''' Initialize leaves NumeroFactura as "", and setting NumeroFactura never parses into this
    ''' field.
    ''' </summary>
    Public Property Factura_Numero() As Long
        Get
            Return _Factura_Numero
        End Get
        Set(value As Long)
            _Factura_Numero = value
        End Set
    End Property
    Public Property Preventa_Numero() As String
        Get
            Return _Preventa_Numero
        End Get
        Set(value As String)
            _Preventa_Numero = value
        End Set
    End Property
    Public Property Serie_id() As String
        Get
            Return _Serie_id
        End Get
        Set(value As String)
            _Serie_id = value
        End Set
    End Property
    Public Property Resol_id() As String
        Get
            Return _Resol_id
        End Get
        Set(value As String)
            _Resol_id = value
        End Set
    End Property
    Public Property Resol_Fecha() As Date
        Get
            Return _Resol_Fecha
        End Get
        Set(value As Date)
            _Resol_Fecha = value
        End Set
    End Property
    ''' <summary>
    ''' Example: with Resol_Doc_Inicio = 1 and Resol_Doc_Final = 500, a Factura_Numero of 501 is
    ''' still stored without complaint. Any range check has to be done by the caller.
    ''' </summary>
    Public Property Resol_Doc_Inicio() As Long
        Get
            Return _Resol_Doc_Inicio
        End Get
        Set(value As Long)
            _Resol_Doc_Inicio = value
        End Set
    End Property
    Public Property Resol_Doc_Final() As Long
        Get
            Return _Resol_Doc_Final
        End Get
        Set(value As Long)
            _Resol_Doc_Final = value
        End Set
    End Property
    Public Property Resol_Tipo_Comprobante() As String
        Get
            Return _Resol_Tipo_Comprobante
        End Get
        Set(value As String)
            _Resol_Tipo_Comprobante = value
        End Set
    End Property
    Public Property Identificacion_Id() As String
        Get
            Return _Identificacion_Id
        End Get
        Set(value As String)
            _Identificacion_Id = value
        End Set
    End Property
    Public Property Identificacion_Nombre() As String
        Get
            Return _Identificacion_Nombre
        End Get
        Set(value As String)
            _Identificacion_Nombre = value
        End Set
    End Property
    Public Property Identificacion_Direccion() As String
        Get
            Return _Identificacion_Direccion
        End Get
        Set(value As String)
            _Identificacion_Direccion = value
        End Set
    End Property
    Public Property Factura_Estado() As String
        Get
            Return _Factura_Estado
        End Get
        Set(value As String)
            _Factura_Estado = value
        End Set
    End Property
    Public Property Caja_Devolucion() As Integer
        Get
            Return _Caja_Devolucion
        End Get
        Set(value As Integer)
            _Caja_Devolucion = value
        End Set
    End Property
    Public Property Factura_Devolucion_Numero() As Long
        Get
            Return _Factura_Devolucion_Numero
        End Get
        Set(value As Long)
            _Factura_Devolucion_Numero = value
        End Set
    End Property
    Public Property Factura_Serie_id() As String
        Get
            Return _Factura_Serie_id
        End Get
        Set(value As String)
            _Factura_Serie_id = value
        End Set
    End Property
    Public Property Factura_Devolucion_Fecha() As Date
        Get
            Return _Factura_Devolucion_Fecha
        End Get
        Set(value As Date)
            _Factura_Devolucion_Fecha = value
        End Set
    End Property
    Public Property Numero_CAI() As String
        Get
            Return _Numero_CAI
        End Get
        Set(value As String)
            _Numero_CAI = value
        End Set
    End Property
    ''' <summary>
    ''' Backed by _MsgError, separate from _Error behind Mensaje_Error. Setting one does not clear
    ''' or copy into the other.
    ''' </summary>
    Public Property MSG_Error() As String
        Get
            Return _MsgError
        End Get
        Set(value As String)
            _MsgError = value
        End Set
    End Property
    Public Property Resol_Fec_Vencimiento() As Date
        Get
            Return _Resol_Fec_Vencimiento
        End Get
        Set(value As Date)
            _Resol_Fec_Vencimiento = value
        End Set
    End Property
    Public Property Identificacion_FE_Id() As String
        Get
            Return _Identificacion_FE_Id
        End Get
        Set(value As String)
            _Identificacion_FE_Id = value
        End Set
    End Property
    Public Property SubDoc_Tipo_Consecutivo() As String
        Get
            Return _SubDoc_Tipo_Consecutivo
        End Get
        Set(value As String)
            _SubDoc_Tipo_Consecutivo = value
        End Set
    End Property
    Public Property Factura_Folio_Electronico() As String
        Get
            Return _Factura_Folio_Electronico
        End Get
        Set(value As String)
            _Factura_Folio_Electronico = value
        End Set
    End Property
    Public Property Factura_Clave_Numerica() As String
        Get
            Return _Factura_Clave_Numerica
        End Get
        Set(value As String)
            _Factura_Clave_Numerica = value
        End Set
    End Property
    Public Property Factura_Codigo_SubDocInterfaz_FE() As String
        Get
            Return _Factura_Codigo_SubDocInterfaz_FE
        End Get
        Set(value As String)
            _Factura_Codigo_SubDocInterfaz_FE = value
        End Set
    End Property
    Public Property Factura_Electronica_Devolucion() As String
        Get
            Return _Factura_Electronica_Devolucion
        End Get
        Set(value As String)
            _Factura_Electronica_Devolucion = value
        End Set
    End Property
    Public Property Bitacora_FE_Id() As Long
        Get
            Return _Bitacora_FE_Id
        End Get
        Set(value As Long)
            _Bitacora_FE_Id = value
        End Set
    End Property
    Public Property Receptor_Id() As Long
        Get
            Return _Receptor_Id
        End Get
        Set(value As Long)
            _Receptor_Id = value
        End Set
    End Property
    ''' <summary>
    ''' Backed by _Error, which is a different field from the one behind MSG_Error. Writing one
    ''' property leaves the other unchanged, so a check must read the property the producer of the
    ''' message wrote. _Error has an initializer, so this returns "" even before Initialize, while
    ''' MSG_Error returns Nothing until then.
    ''' </summary>
    Public Property Mensaje_Error() As String
        Get
            Return _Error
        End Get
        Set(value As String)
            _Error = value
        End Set
    End Property
    Public Property Factura_Correo() As String
        Get
            Return _Factura_Correo
        End Get
        Set(value As String)
            _Factura_Correo = value
        End Set
    End Property
    Public Property Factura_Exonera_Tipo() As String
        Get
            Return _Factura_Exonera_Tipo
        End Get
        Set(value As String)
            _Factura_Exonera_Tipo = value
        End Set
    End Property
    Public Property Factura_Exonera_NumDoc() As String
        Get
            Return _Factura_Exonera_NumDoc
        End Get
        Set(value As String)
            _Factura_Exonera_NumDoc = value
        End Set
    End Property
    Public Property Factura_Exonera_Nombre() As String
        Get
            Return _Factura_Exonera_Nombre
        End Get
        Set(value As String)
            _Factura_Exonera_Nombre = value
        End Set
    End Property
    Public Property Factura_Exonera_Fecha() As Date
        Get
            Return _Factura_Exonera_Fecha
        End Get
        Set(value As Date)
            _Factura_Exonera_Fecha = value
        End Set
    End Property
    Public Property Factura_Exonera_Porcentaje() As Double
        Get
            Return _Factura_Exonera_Porcentaje
        End Get
        Set(value As Double)
            _Factura_Exonera_Porcentaje = value
        End Set
    End Property
    Public Property FP_GiftCard() As Double
        Get
            Return _FP_GiftCard
        End Get
        Set(ByVal value As Double)
            _FP_GiftCard = value
        End Set
    End Property
    Public Property FP_Transferencia() As Double
        Get
            Return _FP_Transferencia
        End Get
        Set(ByVal value As Double)
            _FP_Transferencia = value
        End Set
    End Property
    Public Property FP_Otra() As Double
        Get
            Return _FP_Otra
        End Get
        Set(ByVal value As Double)
            _FP_Otra = value
        End Set
    End Property
    Public Property Servicios_Impuesto_Devuelto() As Double
        Get
            Return _Servicios_Impuesto_Devuelto
        End Get
        Set(ByVal value As Double)
            _Servicios_Impuesto_Devuelto = value
        End Set
    End Property

    ''' <summary>
    ''' Resets every field to the starting values of an invoice. The class has no constructor, so
    ''' until this runs, strings are Nothing, numbers are 0 and dates are 1/1/0001. Call it on a new
    ''' instance before filling it, and again before reusing one for another invoice.
    ''' </summary>
    Public Sub Initialize()
        ' No assignment here reads another field, so their order does not affect the result. A new
        ' field only needs its own line somewhere in this method to be reset.
        _Emp_Id = 0
        ' After a reset the document type is Factura_Credito, not the enum's zero value. Callers
        ' issuing any other document type must set TipoDoc_id after calling Initialize, because
        ' Initialize overwrites it.
        _TipoDoc_id = TTipoDoc.Factura_Credito
        _Suc_Id = 0
        _Caja_Id = 0
        _Factura_Id = 0
        _Tipo_Id = 0
        _SubDoc_id = 0
        _Bodega_Id = 0
        _Cliente_Id = 0
        _Afiliado_Id = 0

        _Operacion_id = 0
        _Cierre_id = 0
        _Usuario_Id = 0
        _Vendedor_Id = 0
        ' 1/1/1900 is the "no date" value every Date field gets here. A test against Date.MinValue
        ' (1/1/0001) will not detect it, and a test against 1/1/1900 will not detect a field on an
        ' instance that never went through Initialize.
        _Fecha = #1/1/1900#
        _Articulos = 0
        ' From here on, text fields get "" rather than staying Nothing, so after Initialize Trim
        ' and Length can be called on them without a null check.
        _Cliente = ""
        _Afiliado_Id = 0
        _Afiliado_Nombre = ""
        _Afiliado_Parentesco = ""
        _Afiliado_CodigoInterno = ""
        _Cliente_Telefono = ""
        _Cliente_Direccion = ""
        _Cliente_Cedula = ""
        _Cliente_Plazo = 0
        ' Cliente_Precio is the only numeric field reset to a nonzero value. Code that treats 0 as
        ' "no price list chosen" will never see 0 after Initialize.
        _Cliente_Precio = 1 'Precio de lista
        _Cliente_DUI = ""
        _Vendedor = ""
        _Usuario = ""
        _Puntos = 0
        _Servicio = 0
        _Costo_Bonificacion = 0
        _Costo = 0
        ' _Redondeo is reset together with the totals. After Initialize, Total_Sin_Redondeo,
        ' Redondeo and Total are all 0 until a caller changes one of them.
        _Redondeo = 0
        _Exento = 0
        _Exento_Bruto = 0
        _Gravado = 0
        _Gravado_Bruto = 0
        _Subtotal = 0
        _Descuento = 0
        _Impuesto = 0
        _Gasto = 0
        _Total_Sin_Redondeo = 0
        _Total = 0
        ' _AcumMonedero and _MonederoTarj_id are cleared together, so a reused instance keeps
        ' neither value from the previous invoice.
        _AcumMonedero = 0
        _MonederoTarj_id = ""
        _OnLine = False
        _Saldo = 0
        _Porc_Desc_Global = 0
        ' Every FP_ amount goes back to 0, including the three declared last further down, so a
        ' reused instance carries no payment split from the previous invoice.
        _FP_Efectivo = 0
        _FP_Tarjeta = 0
        _FP_Cheque = 0
        _FP_Monedero = 0
        _FP_CoPago = 0
        _FP_NotaCredito = 0
        _FP_Cupon = 0
        _FP_Puntos = 0
        _FP_Apartado = 0
        _Vencimiento = #1/1/1900#
        _Factura_Devolucion = ""
        ' Both DataSet and DataTable references are dropped here, not cleared. Any other object
        ' still holding the old reference keeps its rows.
        _Detalle = Nothing
        _Servicios = Nothing
        _Pendiente_Entrega = Nothing
        ' A reused instance no longer carries the previous PreFactura_id or Pedido_Id.
        _PreFactura_id = 0
        _PreFactura_Fecha = #1/1/1900#
        _Transporte = False
        _Pedido_Id = 0
        _NumeroFactura = ""
        _Transporte_Fecha = #1/1/1900#
        _Recibo_Id = 0
        _Monto_Saldo = 0
        _Monto_Cancelado = 0
        _CF_Tarjeta_Id = ""
        _Factura_Cambio_Efectivo = 0
        _Factura_Cupones = 0
        _SubDoc_Nombre = ""
        _Factura_Origen = ""
        _Fecha_Vence = #1/1/1900#
        _Nota_Encabezado = ""
        _Nota_Pie = ""
        _Factura_Devolucion_Efectivo = False
        _Estado = 0
        _Mov_Id = 0
        _Unidad_Simbolo = ""
        _Factura_Clase = 0
        _Apartado_Id = 0
        _Factura_Numero = 0
        _Preventa_Numero = ""
        _Serie_id = ""
        _Resol_id = ""
        ' This date and the two other "1900/01/01" assignments below take a string, which Visual
        ' Basic converts to Date at run time using the current culture. This compiles only with
        ' Option Strict Off. The other Date fields use the #1/1/1900# literal, which needs no
        ' conversion.
        _Resol_Fecha = "1900/01/01"
        _Resol_Doc_Inicio = 0
        _Resol_Doc_Final = 0
        _Resol_Tipo_Comprobante = ""
        _Identificacion_Id = ""
        _Identificacion_Nombre = ""
        _Identificacion_Direccion = ""
        _Factura_Estado = ""
        ' The return fields get the same 0, "" and 1/1/1900 defaults as the other fields, so a
        ' reused instance has no previous Caja_Devolucion or Factura_Devolucion_Numero.
        _Caja_Devolucion = 0
        _Factura_Devolucion_Numero = 0
        _Factura_Serie_id = ""
        _Factura_Devolucion_Fecha = "1900/01/01"
        _Numero_CAI = ""
        ' Both message fields are cleared on reset. This one backs MSG_Error, and _Error further
        ' down backs Mensaje_Error.
        _MsgError = ""
        _Resol_Fec_Vencimiento = "1900/01/01"
        ' The electronic-document fields are all cleared here, along with _Bitacora_FE_Id and
        ' _Receptor_Id just below. A reused instance starts with no Factura_Folio_Electronico,
        ' Factura_Clave_Numerica or Bitacora_FE_Id from the previous one.
        _Identificacion_FE_Id = ""
        _SubDoc_Tipo_Consecutivo = ""
        _Factura_Clave_Numerica = ""
        _Factura_Folio_Electronico = ""
        _Factura_Codigo_SubDocInterfaz_FE = ""
        _Factura_Electronica_Devolucion = ""
        _Bitacora_FE_Id = 0
        _Receptor_Id = 0
        ' Puts _Error back to its initializer value, so Mensaje_Error reads "" just as on a fresh
        ' instance.
        _Error = ""
        _Factura_Correo = ""
        _Factura_Exonera_Tipo = ""
        _Factura_Exonera_NumDoc = ""
        _Factura_Exonera_Nombre = ""
        ' These fields also back the Exonera_ alias properties, so resetting them here resets the
        ' aliases too.
        _Factura_Exonera_Fecha = #1/1/1900#
        _Factura_Exonera_Porcentaje = 0
        _FP_GiftCard = 0
        _FP_Transferencia = 0
        _FP_Otra = 0
        _Servicios_Impuesto_Devuelto = 0
    End Sub

    ' Columns part 020 (Facturacion) reads into the invoice record.
    Public Property Tipo_Identificacion As Integer
    ''' <summary>
    ''' Porc_Retencion, Tipo_Identificacion and the other auto-implemented properties down to
    ''' Actividad_Economica are not assigned by Initialize. They are Nothing or 0 on a new instance
    ''' and keep their previous values when an instance is reused. A caller reusing a record must
    ''' set or clear each one itself.
    ''' </summary>
    Public Property Porc_Retencion As Double
    Public Property Porc_Percepcion As Double
    ''' <summary>
    ''' Monto_ and Porc_ values are independent. For example, setting Porc_Retencion = 13 does not
    ''' fill Monto_Retencion, which keeps its own stored value.
    ''' </summary>
    Public Property Monto_Retencion As Double
    Public Property Monto_Percepcion As Double
    Public Property Marca_Comercial_Id As Integer
    ''' <summary>
    ''' Identificacion_Correo and Identificacion_Correo_CC are two separate strings with no format
    ''' check, and nothing here splits or joins multiple addresses.
    ''' </summary>
    Public Property Identificacion_Correo As String
    Public Property Identificacion_Correo_CC As String
    ''' <summary>
    ''' These three strings are stored as given, with no check on length or content.
    ''' </summary>
    Public Property Factura_Num_Contingencia As String
    Public Property Factura_Num_Acceso As String
    Public Property Factura_Autorizacion_DTE As String
    ''' <summary>
    ''' Has its own backing field. It is not an alias of Factura_Exonera_NumDoc, which is shared
    ''' with Exonera_NumDoc below.
    ''' </summary>
    Public Property Exonera_Registro_Doc As String
    ''' <summary>
    ''' Example: setting Descuento_Gravado = 5 and Descuento_Exento = 3 leaves Descuento at its own
    ''' stored value. Nothing adds the two into a total of 8.
    ''' </summary>
    Public Property Descuento_Gravado As Double
    Public Property Descuento_Exento As Double
    Public Property Nivel1_Id As Integer
    Public Property Nivel2_Id As Integer
    ''' <summary>
    ''' A String rather than a Guid, so no format is enforced, and any parsing is up to the caller.
    ''' </summary>
    Public Property Guidd As String
    Public Property Cliente_Registro As String
    Public Property Actividad_Economica As String

    ' Other names part 020 uses for the exoneration fields above.
    Public Property Exonera_Registro_Tipo() As String
        Get
            ' Reads the same field as Factura_Exonera_Tipo, so a value written through either name
            ' is returned by both.
            Return _Factura_Exonera_Tipo
        End Get
        Set(value As String)
            _Factura_Exonera_Tipo = value
        End Set
    End Property
    Public Property Exonera_Registro_Porc() As Double
        Get
            ' Example: after Exonera_Registro_Porc = 13, reading Factura_Exonera_Porcentaje also
            ' returns 13, and Initialize resets both names to 0 at once.
            Return _Factura_Exonera_Porcentaje
        End Get
        Set(value As Double)
            _Factura_Exonera_Porcentaje = value
        End Set
    End Property
    Public Property Exonera_Registro_Fecha() As Date
        Get
            ' Shares its field with Factura_Exonera_Fecha, so after Initialize both names read
            ' 1/1/1900.
            Return _Factura_Exonera_Fecha
        End Get
        Set(value As Date)
            _Factura_Exonera_Fecha = value
        End Set
    End Property
    Public Property Exonera_NumDoc() As String
        Get
            ' The alias that shares a field with Factura_Exonera_NumDoc. Exonera_Registro_Doc
            ' above has separate storage.
            Return _Factura_Exonera_NumDoc
        End Get
        Set(value As String)
            _Factura_Exonera_NumDoc = value
        End Set
    End Property
    Public Property Exonera_Nombre() As String
        Get
            ' Shares its field with Factura_Exonera_Nombre. Writing either name overwrites the
            ' value read through the other.
            Return _Factura_Exonera_Nombre
        End Get
        Set(value As String)
            _Factura_Exonera_Nombre = value
        End Set
    End Property
End Class

''' <summary>
''' Holds one discount rule. Unlike TRegFactura, it sets its defaults in the constructor, so a new
''' instance is ready without further calls. It has no reset method, so reusing an instance means
''' overwriting every property. Its setters do no validation either, so Porcentaje accepts any
''' value, including negative ones.
''' </summary>
Public Class TRegFacturaDescuento
    ''' <summary>
    ''' Starts at 0 from the constructor. Nothing here links it to TRegFactura or to any of its ids.
    ''' </summary>
    Private _ID As Integer
    ''' <summary>
    ''' _Tipo and _Origen are enums. The setters accept any value of the enum type, including an
    ''' Integer converted to it that matches no named member.
    ''' </summary>
    Private _Tipo As TipoDescuento
    Private _Origen As OrigenDescuento
    Private _Nombre As String
    ''' <summary>
    ''' Double with no fixed scale, so nothing decides whether 10 or 0.10 is meant.
    ''' </summary>
    Private _Porcentaje As Double
    Private _PrecioDefault As Boolean
    Private _Precio As Integer
    Public Property ID() As Integer
        Get
            Return _ID
        End Get
        Set(value As Integer)
            _ID = value
        End Set
    End Property
    Public Property Nombre() As String
        Get
            Return _Nombre
        End Get
        Set(value As String)
            _Nombre = value
        End Set
    End Property
    ''' <summary>
    ''' Setting Porcentaje computes no amount. The record only carries the number.
    ''' </summary>
    Public Property Porcentaje() As Double
        Get
            Return _Porcentaje
        End Get
        Set(value As Double)
            _Porcentaje = value
        End Set
    End Property
    Public Property Tipo() As TipoDescuento
        Get
            Return _Tipo
        End Get
        Set(value As TipoDescuento)
            _Tipo = value
        End Set
    End Property
    Public Property Origen() As OrigenDescuento
        Get
            Return _Origen
        End Get
        Set(value As OrigenDescuento)
            _Origen = value
        End Set
    End Property

    ''' <summary>
    ''' A Boolean set apart from Precio. Setting it to False does not change Precio, and setting
    ''' Precio does not change it.
    ''' </summary>
    Public Property PrecioDefault() As Boolean
        Get
            Return _PrecioDefault
        End Get
        Set(value As Boolean)
            _PrecioDefault = value
        End Set
    End Property

    ''' <summary>
    ''' Integer starting at 1. Any value is stored, including 0 or a negative number.
    ''' </summary>
    Public Property Precio() As Integer
        Get
            Return _Precio
        End Get
        Set(value As Integer)
            _Precio = value
        End Set
    End Property

    ''' <summary>
    ''' Precio starts at 1, the same value TRegFactura.Initialize gives Cliente_Precio, which is
    ''' commented there as the list price. PrecioDefault starts True. The two are set independently,
    ''' and nothing here keeps them consistent if a caller changes one.
    ''' </summary>
    Public Sub New()
        ' New takes no arguments, so a caller that needs a different Tipo, Origen or Precio must
        ' assign it after construction.
        _ID = 0
        _Tipo = TipoDescuento.Articulo
        _Origen = OrigenDescuento.No_Tipificado
        _Nombre = ""
        _Porcentaje = 0
        _PrecioDefault = True
        _Precio = 1
    End Sub
End Class

End Namespace
