' Holds the figures of one cash-register closing as a flat set of read-write properties, each over
' its own private field. Initialize is the only method that does more than pass a value through.
' Callers fill the properties, read them back, and call Initialize to return an instance to its
' reset values before filling it for another closing. No property reads or changes any other
' field, so every total, count and date is exactly what the caller last wrote. A new instance that
' has not been through Initialize holds .NET defaults instead of the reset values: Nothing for the
' strings and Date.MinValue for both dates.
Namespace WELVAVEX.AccesoTablas
''' <summary>
''' Plain holder for the figures of one register closing. Every property passes straight through to
''' its backing field with no checks, so negative amounts, a closing date before the opening date,
''' or a Final value below an Inicial value are all stored exactly as given. The five
''' per-receipt-type blocks further down share the same set of fields under different suffixes. A
''' figure added to one block should be added to all five and to Initialize.
''' </summary>
Public Class TRegCajaCierre
    ''' <summary>
    ''' Resets the fields so one instance can be reused for another closing. It is a plain Sub, not
    ''' Sub New, so it runs only when something calls it. A new field needs its own line here, or
    ''' its previous value survives the reset.
    ''' </summary>
    Sub Initialize()
        ' The six identifier fields go back to 0, which is also their value on a new instance. A 0
        ' in Cierre_id or Emp_id therefore cannot tell a reset record from one that was never
        ' filled.
        _Emp_id = 0
        _Suc_id = 0
        _Caja_id = 0
        _Cierre_id = 0
        ' Operacion_id and Cierre_id are reset independently, and nothing in the class links an
        ' operation to a closing.
        _Operacion_id = 0
        _Usuario_id = 0
        ' Strings are reset to "" rather than Nothing, so members such as Length can be used right
        ' after a reset without a Nothing check.
        _Usuario = ""
        ' The string is converted to a Date at run time, which needs Option Strict Off. Both dates
        ' then reset to January 1, 1900, not Date.MinValue. A test for an unset date has to
        ' compare against this value.
        _Fecha_Apertura = "1900/01/01"
        _Fecha_Cierre = "1900/01/01"
        _Estado = ""
        ' The two opening amounts reset to 0 along with the sales figures. A reused instance has
        ' no opening amounts until the caller sets them again.
        _Monto_Apertura_Efect = 0
        _Monto_Apertura_Art = 0
        ' Articulos_Cantidad is an Integer, while most figures here are Double. The per-type
        ' Articulos_Cant_ counts further down are reset separately and are not summed into it.
        _Articulos_Cantidad = 0
        _Costo = 0
        _Exento = 0
        _Exento_Bruto = 0
        _Gravado = 0
        _Gravado_Bruto = 0
        _Subtotal = 0
        _Descuento = 0
        _Impuesto = 0
        _Impuesto_Devuelto = 0
        _Gasto = 0
        _Servicio = 0
        _Total_Sin_Redondeo = 0
        _Total = 0
        _Redondeo = 0
        ' Eleven payment-form fields start here. FP_Apartado belongs with them by name but is
        ' reset further down, beside Deposito, so a change to the FP_ set has to look in both
        ' places.
        _FP_Efectivo = 0
        _FP_Tarjeta = 0
        _FP_Cheque = 0
        _FP_Cupon = 0
        _FP_Monedero = 0
        _FP_CoPago = 0
        _FP_NotaCredito = 0
        _FP_Puntos = 0
        _FP_GiftCard = 0
        _FP_Transferencia = 0
        _FP_Otra = 0
        ' Nine withdrawal fields mirror the FP_ names, but there is no Ret_CoPago, Ret_Puntos or
        ' Ret_Apartado. Code that pairs FP_ and Ret_ figures by suffix has to allow for a missing
        ' partner.
        _Ret_Efectivo = 0
        _Ret_Tarjeta = 0
        _Ret_Cheque = 0
        _Ret_Cupon = 0
        _Ret_Monedero = 0
        _Ret_NotaCredito = 0
        _Ret_GiftCard = 0
        _Ret_Transferencia = 0
        _Ret_Otra = 0
        ' The four return amounts reset independently. Devoluciones is not kept as the sum of the
        ' Credito, Efectivo and Adicionales parts, so each must be written on its own.
        _Devoluciones = 0
        _Devoluciones_Credito = 0
        _Devoluciones_EFectivo = 0
        _Devoluciones_Adicionales = 0
        ' Articulos is reset to Nothing, not to an empty DataSet. Its tables cannot be read after
        ' a reset until a DataSet is assigned.
        _Articulos = Nothing
        ' A reset record counts as not synced, so a reused instance never carries the flag over
        ' from the previous closing.
        _Sincronizado = False
        ' Deposito is text and resets to "" like Usuario and Estado, not to 0 like the amounts
        ' around it.
        _Deposito = ""
        _FP_Apartado = 0
        ' The accumulated-maximum pair resets to 0 together, and nothing in this class compares
        ' any amount against either of them.
        _Monto_Maximo_Acumulado = 0
        _Monto_Maximo_Acumulado_Bloqueo = 0
        _Recibo_ServExterno = 0
        ' Cierre_Retiro_Monto_Apertura is a Double and Retiro next to it is an Integer. Both reset
        ' to 0, but they accept different ranges of values.
        _Cierre_Retiro_Monto_Apertura = 0
        _Retiro = 0
        ' The receipt-type blocks begin here with TC, the only block that carries Inicial and
        ' Final. TC has fifteen fields, and the FC, CF, NC and ND blocks reset below have thirteen
        ' each.
        _Inicial_TC = 0
        _Final_TC = 0
        _Articulos_Cant_TC = 0
        _Exento_TC = 0
        _Gravado_TC = 0
        _Descuento_TC = 0
        _Impuesto_TC = 0
        _Redondeo_TC = 0
        _Creditos_TC = 0
        _Devoluciones_TC = 0
        _Notas_Credito_TC = 0
        ' Fields starting with No_ are Integer counts of documents. The unprefixed fields beside
        ' them are Double amounts. Keep that pairing when adding a figure.
        _No_Creditos_TC = 0
        _No_Contados_TC = 0
        _No_Devoluciones_TC = 0
        _No_Notas_Credito_TC = 0
        ' The assignments in Initialize are independent of one another, so their order within a
        ' block has no effect on the result. FC has no Inicial or Final fields to reset.
        _Articulos_Cant_FC = 0
        _Exento_FC = 0
        _Gravado_FC = 0
        _Descuento_FC = 0
        _Impuesto_FC = 0
        _Redondeo_FC = 0
        _Creditos_FC = 0
        _Devoluciones_FC = 0
        _Notas_Credito_FC = 0
        _No_Creditos_FC = 0
        _No_Devoluciones_FC = 0
        _No_Notas_Credito_FC = 0
        _No_Contados_FC = 0
        ' The CF, NC and ND runs below repeat the FC run with only the suffix changed. Comparing
        ' them line by line with the FC run above shows at once whether a field was left out.
        _Articulos_Cant_CF = 0
        _Exento_CF = 0
        _Gravado_CF = 0
        _Descuento_CF = 0
        _Impuesto_CF = 0
        _Redondeo_CF = 0
        _Creditos_CF = 0
        _Devoluciones_CF = 0
        _Notas_Credito_CF = 0
        _No_Creditos_CF = 0
        _No_Devoluciones_CF = 0
        _No_Notas_Credito_CF = 0
        _No_Contados_CF = 0
        _Articulos_Cant_NC = 0
        _Exento_NC = 0
        _Gravado_NC = 0
        _Descuento_NC = 0
        _Impuesto_NC = 0
        _Redondeo_NC = 0
        _Creditos_NC = 0
        _Devoluciones_NC = 0
        _Notas_Credito_NC = 0
        _No_Creditos_NC = 0
        _No_Devoluciones_NC = 0
        _No_Notas_Credito_NC = 0
        _No_Contados_NC = 0
        _Articulos_Cant_ND = 0
        _Exento_ND = 0
        _Gravado_ND = 0
        _Descuento_ND = 0
        _Impuesto_ND = 0
        _Redondeo_ND = 0
        _Creditos_ND = 0
        _Devoluciones_ND = 0
        _Notas_Credito_ND = 0
        _No_Creditos_ND = 0
        _No_Devoluciones_ND = 0
        _No_Notas_Credito_ND = 0
        _No_Contados_ND = 0
        ' The backing field is an Object, so assigning 0 here stores a boxed Integer rather than a
        ' Double. The property getter converts it, so a read after a reset still gives 0.0.
        _Servicio_Impuesto_Devuelto = 0
    End Sub


    ''' <summary>
    ''' Identifiers are stored as given, including negatives and 0. Nothing in the class looks them
    ''' up or checks that Suc_id and Caja_id belong to Emp_id.
    ''' </summary>
    Private _Emp_id As Integer
    Public Property Emp_id() As Integer
        Get
            Return _Emp_id
        End Get
        Set(ByVal value As Integer)
            _Emp_id = value
        End Set
    End Property

    Private _Suc_id As Integer
    Public Property Suc_id() As Integer
        Get
            Return _Suc_id
        End Get
        Set(ByVal value As Integer)
            _Suc_id = value
        End Set
    End Property

    Private _Caja_id As Integer
    Public Property Caja_id() As Integer
        Get
            Return _Caja_id
        End Get
        Set(ByVal value As Integer)
            _Caja_id = value
        End Set
    End Property


    Private _Cierre_id As Integer
    Public Property Cierre_id() As Integer
        Get
            Return _Cierre_id
        End Get
        Set(ByVal value As Integer)
            _Cierre_id = value
        End Set
    End Property

    Private _Operacion_id As Integer
    Public Property Operacion_id() As Integer
        Get
            Return _Operacion_id
        End Get
        Set(ByVal value As Integer)
            _Operacion_id = value
        End Set
    End Property

    ''' <summary>
    ''' Usuario_id and the Usuario text below are separate fields. Setting one neither fills nor
    ''' checks the other, so both have to come from the same source to stay consistent.
    ''' </summary>
    Private _Usuario_id As Integer
    Public Property Usuario_id() As Integer
        Get
            Return _Usuario_id
        End Get
        Set(ByVal value As Integer)
            _Usuario_id = value
        End Set
    End Property

    Private _Usuario As String
    Public Property Usuario() As String
        Get
            Return _Usuario
        End Get
        Set(ByVal value As String)
            _Usuario = value
        End Set
    End Property

    ''' <summary>
    ''' On a new instance this field holds Date.MinValue, 1 January 0001, while Initialize sets 1
    ''' January 1900. A check for an unset opening date that compares against only one of them
    ''' misses the other case.
    ''' </summary>
    Private _Fecha_Apertura As DateTime
    ''' <summary>
    ''' The backing field is declared DateTime and the property Date. In Visual Basic these are the
    ''' same type, so no conversion happens here.
    ''' </summary>
    Public Property Fecha_Apertura() As Date
        Get
            Return _Fecha_Apertura
        End Get
        Set(ByVal value As Date)
            _Fecha_Apertura = value
        End Set
    End Property

    ''' <summary>
    ''' DateTime equality and ordering compare ticks only and ignore Kind. A local value and a UTC
    ''' value with the same clock reading therefore compare as equal here, even though they mean
    ''' different instants.
    ''' </summary>
    Private _Fecha_Cierre As DateTime
    Public Property Fecha_Cierre() As Date
        Get
            Return _Fecha_Cierre
        End Get
        Set(ByVal value As Date)
            _Fecha_Cierre = value
        End Set
    End Property

    ''' <summary>
    ''' Estado is free text, and the class holds no list of allowed states. The Visual Basic =
    ''' operator treats Nothing and "" as equal, so Estado = "" is True both after a reset and on a
    ''' new instance. Estado.Length, however, fails on the new instance.
    ''' </summary>
    Private _Estado As String
    Public Property Estado() As String
        Get
            Return _Estado
        End Get
        Set(ByVal value As String)
            _Estado = value
        End Set
    End Property

    ''' <summary>
    ''' Amounts are Double, so adding many of them can pick up binary rounding error. For example,
    ''' 0.1 + 0.2 gives 0.30000000000000004, so totals built from these fields may not match to the
    ''' last digit.
    ''' </summary>
    Private _Monto_Apertura_Efect As Double
    ''' <summary>
    ''' Monto_Apertura_Efect and Monto_Apertura_Art are two separate opening amounts. The class does
    ''' not add either one into Total or any other figure.
    ''' </summary>
    Public Property Monto_Apertura_Efect() As Double
        Get
            Return _Monto_Apertura_Efect
        End Get
        Set(ByVal value As Double)
            _Monto_Apertura_Efect = value
        End Set
    End Property

    Private _Monto_Apertura_Art As Double
    Public Property Monto_Apertura_Art() As Double
        Get
            Return _Monto_Apertura_Art
        End Get
        Set(ByVal value As Double)
            _Monto_Apertura_Art = value
        End Set
    End Property

    ''' <summary>
    ''' Articulos_Cantidad is not taken from the Articulos DataSet. Setting, replacing or clearing
    ''' the DataSet leaves this count as it was last written.
    ''' </summary>
    Private _Articulos_Cantidad As Integer
    Public Property Articulos_Cantidad() As Integer
        Get
            Return _Articulos_Cantidad
        End Get
        Set(ByVal value As Integer)
            _Articulos_Cantidad = value
        End Set
    End Property

    ''' <summary>
    ''' Costo is stored apart from Subtotal and Total, so the caller must work out any margin from
    ''' the values read back here.
    ''' </summary>
    Private _Costo As Double
    Public Property Costo() As Double
        Get
            Return _Costo
        End Get
        Set(ByVal value As Double)
            _Costo = value
        End Set
    End Property

    ''' <summary>
    ''' Exento and Exento_Bruto are an independent pair, as are Gravado and Gravado_Bruto below.
    ''' Writing the net figure leaves the gross one at its previous value.
    ''' </summary>
    Private _Exento As Double
    Public Property Exento() As Double
        Get
            Return _Exento
        End Get
        Set(ByVal value As Double)
            _Exento = value
        End Set
    End Property

    Private _Exento_Bruto As Double
    Public Property Exento_Bruto() As Double
        Get
            Return _Exento_Bruto
        End Get
        Set(ByVal value As Double)
            _Exento_Bruto = value
        End Set
    End Property

    Private _Gravado As Double
    Public Property Gravado() As Double
        Get
            Return _Gravado
        End Get
        Set(ByVal value As Double)
            _Gravado = value
        End Set
    End Property

    Private _Gravado_Bruto As Double
    Public Property Gravado_Bruto() As Double
        Get
            Return _Gravado_Bruto
        End Get
        Set(ByVal value As Double)
            _Gravado_Bruto = value
        End Set
    End Property

    ''' <summary>
    ''' Subtotal is not computed from its parts. For example, after Exento is set to 10 and Gravado
    ''' to 20, Subtotal still returns whatever was last written to it, which is 0 after a reset, not
    ''' 30.
    ''' </summary>
    Private _Subtotal As Double
    Public Property Subtotal() As Double
        Get
            Return _Subtotal
        End Get
        Set(ByVal value As Double)
            _Subtotal = value
        End Set
    End Property

    ''' <summary>
    ''' Descuento is not subtracted from anything here. Code that totals the figures has to apply
    ''' its sign itself.
    ''' </summary>
    Private _Descuento As Double
    Public Property Descuento() As Double
        Get
            Return _Descuento
        End Get
        Set(ByVal value As Double)
            _Descuento = value
        End Set
    End Property

    ''' <summary>
    ''' Impuesto and Impuesto_Devuelto are kept apart, so the reader must compute any net tax
    ''' figure. For instance, values of 15 and 3 give 12, but no property returns 12.
    ''' </summary>
    Private _Impuesto As Double
    Public Property Impuesto() As Double
        Get
            Return _Impuesto
        End Get
        Set(ByVal value As Double)
            _Impuesto = value
        End Set
    End Property

    Private _Impuesto_Devuelto As Double
    Public Property Impuesto_Devuelto() As Double
        Get
            Return _Impuesto_Devuelto
        End Get
        Set(ByVal value As Double)
            _Impuesto_Devuelto = value
        End Set
    End Property

    ''' <summary>
    ''' Gasto and Servicio are separate amounts. A related figure, Servicio_Impuesto_Devuelto, is
    ''' declared at the end of the class with an Object backing field rather than a Double.
    ''' </summary>
    Private _Gasto As Double
    Public Property Gasto() As Double
        Get
            Return _Gasto
        End Get
        Set(ByVal value As Double)
            _Gasto = value
        End Set
    End Property

    Private _Servicio As Double
    Public Property Servicio() As Double
        Get
            Return _Servicio
        End Get
        Set(ByVal value As Double)
            _Servicio = value
        End Set
    End Property

    Private _Total_Sin_Redondeo As Double
    ''' <summary>
    ''' Total_Sin_Redondeo, Total and Redondeo are stored separately. Nothing in this class keeps
    ''' Total equal to Total_Sin_Redondeo plus Redondeo, so whoever fills them must set all three
    ''' together.
    ''' </summary>
    Public Property Total_Sin_Redondeo() As Double
        Get
            Return _Total_Sin_Redondeo
        End Get
        Set(ByVal value As Double)
            _Total_Sin_Redondeo = value
        End Set
    End Property

    ''' <summary>
    ''' Total is a Double, like the amounts it is meant to match. When checking it against a sum of
    ''' FP_ fields, compare within a small tolerance rather than with =, because of the binary
    ''' rounding described for the amounts above.
    ''' </summary>
    Private _Total As Double
    Public Property Total() As Double
        Get
            Return _Total
        End Get
        Set(ByVal value As Double)
            _Total = value
        End Set
    End Property

    ''' <summary>
    ''' Redondeo accepts positive and negative values alike. A Total of 100 is consistent with a
    ''' Total_Sin_Redondeo of 99.98 and a Redondeo near 0.02, or of 100.03 and a Redondeo near
    ''' -0.03, but the class works out neither.
    ''' </summary>
    Private _Redondeo As Double
    Public Property Redondeo() As Double
        Get
            Return _Redondeo
        End Get
        Set(ByVal value As Double)
            _Redondeo = value
        End Set
    End Property

    ''' <summary>
    ''' The FP_ amounts are not summed or checked against Total. A split such as 60 in FP_Efectivo
    ''' and 40 in FP_Tarjeta balances a Total of 100 only because the caller wrote matching values.
    ''' </summary>
    Private _FP_Efectivo As Double
    Public Property FP_Efectivo() As Double
        Get
            Return _FP_Efectivo
        End Get
        Set(ByVal value As Double)
            _FP_Efectivo = value
        End Set
    End Property

    Private _FP_Tarjeta As Double
    Public Property FP_Tarjeta() As Double
        Get
            Return _FP_Tarjeta
        End Get
        Set(ByVal value As Double)
            _FP_Tarjeta = value
        End Set
    End Property

    Private _FP_Cheque As Double
    Public Property FP_Cheque() As Double
        Get
            Return _FP_Cheque
        End Get
        Set(ByVal value As Double)
            _FP_Cheque = value
        End Set
    End Property

    Private _FP_Cupon As Double
    Public Property FP_Cupon() As Double
        Get
            Return _FP_Cupon
        End Get
        Set(ByVal value As Double)
            _FP_Cupon = value
        End Set
    End Property

    Private _FP_Monedero As Double
    Public Property FP_Monedero() As Double
        Get
            Return _FP_Monedero
        End Get
        Set(ByVal value As Double)
            _FP_Monedero = value
        End Set
    End Property

    ''' <summary>
    ''' FP_CoPago has no matching Ret_ field, unlike FP_Efectivo or FP_Tarjeta.
    ''' </summary>
    Private _FP_CoPago As Double
    Public Property FP_CoPago() As Double
        Get
            Return _FP_CoPago
        End Get
        Set(ByVal value As Double)
            _FP_CoPago = value
        End Set
    End Property

    ''' <summary>
    ''' FP_NotaCredito is stored separately from the per-type Notas_Credito_ amounts and from the NC
    ''' block, so it does not change when those do.
    ''' </summary>
    Private _FP_NotaCredito As Double
    Public Property FP_NotaCredito() As Double
        Get
            Return _FP_NotaCredito
        End Get
        Set(ByVal value As Double)
            _FP_NotaCredito = value
        End Set
    End Property

    ''' <summary>
    ''' FP_Puntos is a Double like the other FP_ fields and also has no Ret_ partner.
    ''' </summary>
    Private _FP_Puntos As Double
    Public Property FP_Puntos() As Double
        Get
            Return _FP_Puntos
        End Get
        Set(ByVal value As Double)
            _FP_Puntos = value
        End Set
    End Property

    Private _FP_GiftCard As Double
    Public Property FP_GiftCard() As Double
        Get
            Return _FP_GiftCard
        End Get
        Set(ByVal value As Double)
            _FP_GiftCard = value
        End Set
    End Property

    Private _FP_Transferencia As Double
    Public Property FP_Transferencia() As Double
        Get
            Return _FP_Transferencia
        End Get
        Set(ByVal value As Double)
            _FP_Transferencia = value
        End Set
    End Property

    ''' <summary>
    ''' FP_Otra and Ret_Otra are the last pair sharing a suffix. FP_Apartado is declared later,
    ''' after Deposito.
    ''' </summary>
    Private _FP_Otra As Double
    Public Property FP_Otra() As Double
        Get
            Return _FP_Otra
        End Get
        Set(ByVal value As Double)
            _FP_Otra = value
        End Set
    End Property


    ''' <summary>
    ''' Each Ret_ amount is separate from the FP_ amount with the same suffix. Writing Ret_Efectivo
    ''' leaves FP_Efectivo unchanged, and no net figure per payment form is kept.
    ''' </summary>
    Private _Ret_Efectivo As Double
    Public Property Ret_Efectivo() As Double
        Get
            Return _Ret_Efectivo
        End Get
        Set(ByVal value As Double)
            _Ret_Efectivo = value
        End Set
    End Property

    Private _Ret_Tarjeta As Double
    Public Property Ret_Tarjeta() As Double
        Get
            Return _Ret_Tarjeta
        End Get
        Set(ByVal value As Double)
            _Ret_Tarjeta = value
        End Set
    End Property

    Private _Ret_Cheque As Double
    Public Property Ret_Cheque() As Double
        Get
            Return _Ret_Cheque
        End Get
        Set(ByVal value As Double)
            _Ret_Cheque = value
        End Set
    End Property

    Private _Ret_Cupon As Double
    Public Property Ret_Cupon() As Double
        Get
            Return _Ret_Cupon
        End Get
        Set(ByVal value As Double)
            _Ret_Cupon = value
        End Set
    End Property

    Private _Ret_Monedero As Double
    Public Property Ret_Monedero() As Double
        Get
            Return _Ret_Monedero
        End Get
        Set(ByVal value As Double)
            _Ret_Monedero = value
        End Set
    End Property

    Private _Ret_NotaCredito As Double
    Public Property Ret_NotaCredito() As Double
        Get
            Return _Ret_NotaCredito
        End Get
        Set(ByVal value As Double)
            _Ret_NotaCredito = value
        End Set
    End Property

    Private _Ret_GiftCard As Double
    Public Property Ret_GiftCard() As Double
        Get
            Return _Ret_GiftCard
        End Get
        Set(ByVal value As Double)
            _Ret_GiftCard = value
        End Set
    End Property

    Private _Ret_Transferencia As Double
    Public Property Ret_Transferencia() As Double
        Get
            Return _Ret_Transferencia
        End Get
        Set(ByVal value As Double)
            _Ret_Transferencia = value
        End Set
    End Property

    Private _Ret_Otra As Double
    Public Property Ret_Otra() As Double
        Get
            Return _Ret_Otra
        End Get
        Set(ByVal value As Double)
            _Ret_Otra = value
        End Set
    End Property

    ''' <summary>
    ''' When Initialize sets this field to Nothing, it drops only this reference and does not change
    ''' the DataSet itself. Any other holder of the same DataSet still sees it intact.
    ''' </summary>
    Private _Articulos As DataSet
    ''' <summary>
    ''' The setter stores the caller's DataSet reference, not a copy. Changes made through either
    ''' reference show in both places.
    ''' </summary>
    Public Property Articulos() As DataSet
        Get
            Return _Articulos
        End Get
        Set(ByVal value As DataSet)
            _Articulos = value
        End Set
    End Property

    ''' <summary>
    ''' Devoluciones is a single overall return amount. The per-type Devoluciones_TC to
    ''' Devoluciones_ND amounts and the No_Devoluciones_ counts are separate and are not summed into
    ''' it.
    ''' </summary>
    Private _Devoluciones As Double
    Public Property Devoluciones() As Double
        Get
            Return _Devoluciones
        End Get
        Set(ByVal value As Double)
            _Devoluciones = value
        End Set
    End Property

    Private _Devoluciones_Credito As Double
    Public Property Devoluciones_Credito() As Double
        Get
            Return _Devoluciones_Credito
        End Get
        Set(ByVal value As Double)
            _Devoluciones_Credito = value
        End Set
    End Property

    ''' <summary>
    ''' The field is spelled _Devoluciones_EFectivo with a capital F, while the property is
    ''' Devoluciones_Efectivo. Visual Basic names are not case-sensitive, so code may use either
    ''' casing, but a case-sensitive text search for the field will miss it.
    ''' </summary>
    Private _Devoluciones_EFectivo As Double
    Public Property Devoluciones_Efectivo() As Double
        Get
            Return _Devoluciones_EFectivo
        End Get
        Set(ByVal value As Double)
            _Devoluciones_EFectivo = value
        End Set
    End Property

    ''' <summary>
    ''' Devoluciones_Adicionales can be written before or after the other return amounts with the
    ''' same result, since no setter here reads another field.
    ''' </summary>
    Private _Devoluciones_Adicionales As Double
    Public Property Devoluciones_Adicionales() As Double
        Get
            Return _Devoluciones_Adicionales
        End Get
        Set(ByVal value As Double)
            _Devoluciones_Adicionales = value
        End Set
    End Property


    ''' <summary>
    ''' A new instance also starts with False here, the Boolean default, so Sincronizado reads the
    ''' same before and after Initialize.
    ''' </summary>
    Private _Sincronizado As Boolean
    Public Property Sincronizado() As Boolean
        Get
            Return _Sincronizado
        End Get
        Set(ByVal value As Boolean)
            _Sincronizado = value
        End Set
    End Property

    ''' <summary>
    ''' Deposito is a String, so any numeric-looking value set here is kept as text and is neither
    ''' converted nor checked.
    ''' </summary>
    Private _Deposito As String
    Public Property Deposito() As String
        Get
            Return _Deposito
        End Get
        Set(ByVal value As String)
            _Deposito = value
        End Set
    End Property

    ''' <summary>
    ''' FP_Apartado sits apart from the other FP_ fields, but it has the same Double type and the
    ''' same reset to 0.
    ''' </summary>
    Private _FP_Apartado As Double
    Public Property FP_Apartado() As Double
        Get
            Return _FP_Apartado
        End Get
        Set(ByVal value As Double)
            _FP_Apartado = value
        End Set
    End Property

    ''' <summary>
    ''' Monto_Maximo_Acumulado and Monto_Maximo_Acumulado_Bloqueo are plain stored values. No code
    ''' here compares Total, FP_Efectivo or any other amount against them.
    ''' </summary>
    Private _Monto_Maximo_Acumulado As Double
    Public Property Monto_Maximo_Acumulado() As Double
        Get
            Return _Monto_Maximo_Acumulado
        End Get
        Set(ByVal value As Double)
            _Monto_Maximo_Acumulado = value
        End Set
    End Property

    Private _Monto_Maximo_Acumulado_Bloqueo As Double
    Public Property Monto_Maximo_Acumulado_Bloqueo() As Double
        Get
            Return _Monto_Maximo_Acumulado_Bloqueo
        End Get
        Set(ByVal value As Double)
            _Monto_Maximo_Acumulado_Bloqueo = value
        End Set
    End Property

    ''' <summary>
    ''' Recibo_ServExterno is held as a separate amount and is not added into Total or the FP_
    ''' figures.
    ''' </summary>
    Private _Recibo_ServExterno As Double
    Public Property Recibo_ServExterno() As Double
        Get
            Return _Recibo_ServExterno
        End Get
        Set(ByVal value As Double)
            _Recibo_ServExterno = value
        End Set
    End Property

    Private _Cierre_Retiro_Monto_Apertura As Double
    Public Property Cierre_Retiro_Monto_Apertura() As Double
        Get
            Return _Cierre_Retiro_Monto_Apertura
        End Get
        Set(ByVal value As Double)
            _Cierre_Retiro_Monto_Apertura = value
        End Set
    End Property


    ''' <summary>
    ''' Retiro holds whole numbers in the Integer range of -2,147,483,648 to 2,147,483,647. A Double
    ''' outside that range cannot be converted, so the caller's assignment fails with an
    ''' OverflowException.
    ''' </summary>
    Private _Retiro As Integer
    ''' <summary>
    ''' Retiro is an Integer, unlike the Double amounts around it. With Option Strict Off, a Double
    ''' assigned here is rounded to the nearest whole number, with halves going to the even one:
    ''' 12.5 becomes 12 and 13.5 becomes 14.
    ''' </summary>
    Public Property Retiro() As Integer
        Get
            Return _Retiro
        End Get
        Set(ByVal value As Integer)
            _Retiro = value
        End Set
    End Property


    ' Tipo de Comprobante Contado
    Private _Inicial_TC As Integer
    ''' <summary>
    ''' Inicial_TC and Final_TC are whole numbers. They reset to zero, and no rule ties one to the
    ''' other.
    ''' </summary>
    Public Property Inicial_TC() As Integer
        Get
            Return _Inicial_TC
        End Get
        Set(ByVal value As Integer)
            _Inicial_TC = value
        End Set
    End Property

    ''' <summary>
    ''' Final_TC is stored as given, whatever Inicial_TC holds. Any difference between the two, such
    ''' as 49 for 1050 and 1001, is left to the caller.
    ''' </summary>
    Private _Final_TC As Integer
    Public Property Final_TC() As Integer
        Get
            Return _Final_TC
        End Get
        Set(ByVal value As Integer)
            _Final_TC = value
        End Set
    End Property

    ''' <summary>
    ''' The per-type item count is an Integer. Under Visual Basic's default overflow checking, a
    ''' running total that passes 2,147,483,647 throws an OverflowException in the caller instead of
    ''' wrapping to a negative number.
    ''' </summary>
    Private _Articulos_Cant_TC As Integer
    Public Property Articulos_Cant_TC() As Integer
        Get
            Return _Articulos_Cant_TC
        End Get
        Set(ByVal value As Integer)
            _Articulos_Cant_TC = value
        End Set
    End Property

    ''' <summary>
    ''' The Double amounts from Exento_TC through Notas_Credito_TC belong to this document type
    ''' only. They are not added into Exento, Gravado or the other overall figures above.
    ''' </summary>
    Private _Exento_TC As Double
    Public Property Exento_TC() As Double
        Get
            Return _Exento_TC
        End Get
        Set(ByVal value As Double)
            _Exento_TC = value
        End Set
    End Property

    Private _Gravado_TC As Double
    Public Property Gravado_TC() As Double
        Get
            Return _Gravado_TC
        End Get
        Set(ByVal value As Double)
            _Gravado_TC = value
        End Set
    End Property

    Private _Descuento_TC As Double
    Public Property Descuento_TC() As Double
        Get
            Return _Descuento_TC
        End Get
        Set(ByVal value As Double)
            _Descuento_TC = value
        End Set
    End Property

    Private _Impuesto_TC As Double
    Public Property Impuesto_TC() As Double
        Get
            Return _Impuesto_TC
        End Get
        Set(ByVal value As Double)
            _Impuesto_TC = value
        End Set
    End Property

    ''' <summary>
    ''' Redondeo_TC is a separate per-type rounding amount. The class does not require the five
    ''' per-type Redondeo_ fields to add up to the overall Redondeo.
    ''' </summary>
    Private _Redondeo_TC As Double
    Public Property Redondeo_TC() As Double
        Get
            Return _Redondeo_TC
        End Get
        Set(ByVal value As Double)
            _Redondeo_TC = value
        End Set
    End Property

    Private _Creditos_TC As Double
    Public Property Creditos_TC() As Double
        Get
            Return _Creditos_TC
        End Get
        Set(ByVal value As Double)
            _Creditos_TC = value
        End Set
    End Property

    Private _Devoluciones_TC As Double
    Public Property Devoluciones_TC() As Double
        Get
            Return _Devoluciones_TC
        End Get
        Set(ByVal value As Double)
            _Devoluciones_TC = value
        End Set
    End Property

    Private _Notas_Credito_TC As Double
    Public Property Notas_Credito_TC() As Double
        Get
            Return _Notas_Credito_TC
        End Get
        Set(ByVal value As Double)
            _Notas_Credito_TC = value
        End Set
    End Property

    ''' <summary>
    ''' No_Creditos_TC pairs with Creditos_TC under the count-and-amount naming described in
    ''' Initialize. The two are set independently, so a count of 3 with an amount of 0 is stored as
    ''' is.
    ''' </summary>
    Private _No_Creditos_TC As Integer
    Public Property No_Creditos_TC() As Integer
        Get
            Return _No_Creditos_TC
        End Get
        Set(ByVal value As Integer)
            _No_Creditos_TC = value
        End Set
    End Property

    Private _No_Devoluciones_TC As Integer
    Public Property No_Devoluciones_TC() As Integer
        Get
            Return _No_Devoluciones_TC
        End Get
        Set(ByVal value As Integer)
            _No_Devoluciones_TC = value
        End Set
    End Property

    Private _No_Notas_Credito_TC As Integer
    Public Property No_Notas_Credito_TC() As Integer
        Get
            Return _No_Notas_Credito_TC
        End Get
        Set(ByVal value As Integer)
            _No_Notas_Credito_TC = value
        End Set
    End Property

    ''' <summary>
    ''' No_Contados_TC has no Double partner in its block, unlike the other three No_ counts, so
    ''' there is no matching amount to check it against.
    ''' </summary>
    Private _No_Contados_TC As Integer
    Public Property No_Contados_TC() As Integer
        Get
            Return _No_Contados_TC
        End Get
        Set(ByVal value As Integer)
            _No_Contados_TC = value
        End Set
    End Property

    'Tipo de comprobante Factura

    Private _Articulos_Cant_FC As Integer
    ''' <summary>
    ''' The FC block starts here. Unlike TC, it has no Inicial or Final fields, and its thirteen
    ''' fields follow the TC names with the FC suffix.
    ''' </summary>
    Public Property Articulos_Cant_FC() As Integer
        Get
            Return _Articulos_Cant_FC
        End Get
        Set(ByVal value As Integer)
            _Articulos_Cant_FC = value
        End Set
    End Property

    Private _Exento_FC As Double
    Public Property Exento_FC() As Double
        Get
            Return _Exento_FC
        End Get
        Set(ByVal value As Double)
            _Exento_FC = value
        End Set
    End Property

    Private _Gravado_FC As Double
    Public Property Gravado_FC() As Double
        Get
            Return _Gravado_FC
        End Get
        Set(ByVal value As Double)
            _Gravado_FC = value
        End Set
    End Property

    Private _Descuento_FC As Double
    Public Property Descuento_FC() As Double
        Get
            Return _Descuento_FC
        End Get
        Set(ByVal value As Double)
            _Descuento_FC = value
        End Set
    End Property

    Private _Impuesto_FC As Double
    Public Property Impuesto_FC() As Double
        Get
            Return _Impuesto_FC
        End Get
        Set(ByVal value As Double)
            _Impuesto_FC = value
        End Set
    End Property

    Private _Redondeo_FC As Double
    Public Property Redondeo_FC() As Double
        Get
            Return _Redondeo_FC
        End Get
        Set(ByVal value As Double)
            _Redondeo_FC = value
        End Set
    End Property

    Private _Creditos_FC As Double
    Public Property Creditos_FC() As Double
        Get
            Return _Creditos_FC
        End Get
        Set(ByVal value As Double)
            _Creditos_FC = value
        End Set
    End Property

    Private _Devoluciones_FC As Double
    Public Property Devoluciones_FC() As Double
        Get
            Return _Devoluciones_FC
        End Get
        Set(ByVal value As Double)
            _Devoluciones_FC = value
        End Set
    End Property

    Private _Notas_Credito_FC As Double
    Public Property Notas_Credito_FC() As Double
        Get
            Return _Notas_Credito_FC
        End Get
        Set(ByVal value As Double)
            _Notas_Credito_FC = value
        End Set
    End Property

    Private _No_Creditos_FC As Integer
    Public Property No_Creditos_FC() As Integer
        Get
            Return _No_Creditos_FC
        End Get
        Set(ByVal value As Integer)
            _No_Creditos_FC = value
        End Set
    End Property

    Private _No_Devoluciones_FC As Integer
    Public Property No_Devoluciones_FC() As Integer
        Get
            Return _No_Devoluciones_FC
        End Get
        Set(ByVal value As Integer)
            _No_Devoluciones_FC = value
        End Set
    End Property

    Private _No_Notas_Credito_FC As Integer
    Public Property No_Notas_Credito_FC() As Integer
        Get
            Return _No_Notas_Credito_FC
        End Get
        Set(ByVal value As Integer)
            _No_Notas_Credito_FC = value
        End Set
    End Property

    ''' <summary>
    ''' No_Contados_FC, like No_Contados_TC, is a count with no matching amount field in its block.
    ''' </summary>
    Private _No_Contados_FC As Integer
    Public Property No_Contados_FC() As Integer
        Get
            Return _No_Contados_FC
        End Get
        Set(ByVal value As Integer)
            _No_Contados_FC = value
        End Set
    End Property

    'Tipo de comprobante Credito fiscal

    Private _Articulos_Cant_CF As Integer
    ''' <summary>
    ''' The CF block repeats the FC layout with the CF suffix. Its values are stored apart from the
    ''' FC and TC blocks, and nothing here moves amounts between types.
    ''' </summary>
    Public Property Articulos_Cant_CF() As Integer
        Get
            Return _Articulos_Cant_CF
        End Get
        Set(ByVal value As Integer)
            _Articulos_Cant_CF = value
        End Set
    End Property

    Private _Exento_CF As Double
    Public Property Exento_CF() As Double
        Get
            Return _Exento_CF
        End Get
        Set(ByVal value As Double)
            _Exento_CF = value
        End Set
    End Property

    Private _Gravado_CF As Double
    Public Property Gravado_CF() As Double
        Get
            Return _Gravado_CF
        End Get
        Set(ByVal value As Double)
            _Gravado_CF = value
        End Set
    End Property

    Private _Descuento_CF As Double
    Public Property Descuento_CF() As Double
        Get
            Return _Descuento_CF
        End Get
        Set(ByVal value As Double)
            _Descuento_CF = value
        End Set
    End Property

    Private _Impuesto_CF As Double
    Public Property Impuesto_CF() As Double
        Get
            Return _Impuesto_CF
        End Get
        Set(ByVal value As Double)
            _Impuesto_CF = value
        End Set
    End Property

    Private _Redondeo_CF As Double
    Public Property Redondeo_CF() As Double
        Get
            Return _Redondeo_CF
        End Get
        Set(ByVal value As Double)
            _Redondeo_CF = value
        End Set
    End Property

    Private _Creditos_CF As Double
    Public Property Creditos_CF() As Double
        Get
            Return _Creditos_CF
        End Get
        Set(ByVal value As Double)
            _Creditos_CF = value
        End Set
    End Property

    Private _Devoluciones_CF As Double
    Public Property Devoluciones_CF() As Double
        Get
            Return _Devoluciones_CF
        End Get
        Set(ByVal value As Double)
            _Devoluciones_CF = value
        End Set
    End Property

    Private _Notas_Credito_CF As Double
    Public Property Notas_Credito_CF() As Double
        Get
            Return _Notas_Credito_CF
        End Get
        Set(ByVal value As Double)
            _Notas_Credito_CF = value
        End Set
    End Property

    Private _No_Creditos_CF As Integer
    Public Property No_Creditos_CF() As Integer
        Get
            Return _No_Creditos_CF
        End Get
        Set(ByVal value As Integer)
            _No_Creditos_CF = value
        End Set
    End Property

    Private _No_Devoluciones_CF As Integer
    Public Property No_Devoluciones_CF() As Integer
        Get
            Return _No_Devoluciones_CF
        End Get
        Set(ByVal value As Integer)
            _No_Devoluciones_CF = value
        End Set
    End Property

    Private _No_Notas_Credito_CF As Integer
    Public Property No_Notas_Credito_CF() As Integer
        Get
            Return _No_Notas_Credito_CF
        End Get
        Set(ByVal value As Integer)
            _No_Notas_Credito_CF = value
        End Set
    End Property

    Private _No_Contados_CF As Integer
    Public Property No_Contados_CF() As Integer
        Get
            Return _No_Contados_CF
        End Get
        Set(ByVal value As Integer)
            _No_Contados_CF = value
        End Set
    End Property

    'Tipo de Comprobante Nota de Credito

    Private _Articulos_Cant_NC As Integer
    ''' <summary>
    ''' The NC block repeats the same layout with the NC suffix. Its Notas_Credito_NC and
    ''' No_Notas_Credito_NC fields are separate from the FP_NotaCredito and Ret_NotaCredito amounts.
    ''' </summary>
    Public Property Articulos_Cant_NC() As Integer
        Get
            Return _Articulos_Cant_NC
        End Get
        Set(ByVal value As Integer)
            _Articulos_Cant_NC = value
        End Set
    End Property

    Private _Exento_NC As Double
    Public Property Exento_NC() As Double
        Get
            Return _Exento_NC
        End Get
        Set(ByVal value As Double)
            _Exento_NC = value
        End Set
    End Property

    Private _Gravado_NC As Double
    Public Property Gravado_NC() As Double
        Get
            Return _Gravado_NC
        End Get
        Set(ByVal value As Double)
            _Gravado_NC = value
        End Set
    End Property

    Private _Descuento_NC As Double
    Public Property Descuento_NC() As Double
        Get
            Return _Descuento_NC
        End Get
        Set(ByVal value As Double)
            _Descuento_NC = value
        End Set
    End Property

    Private _Impuesto_NC As Double
    Public Property Impuesto_NC() As Double
        Get
            Return _Impuesto_NC
        End Get
        Set(ByVal value As Double)
            _Impuesto_NC = value
        End Set
    End Property

    Private _Redondeo_NC As Double
    Public Property Redondeo_NC() As Double
        Get
            Return _Redondeo_NC
        End Get
        Set(ByVal value As Double)
            _Redondeo_NC = value
        End Set
    End Property

    Private _Creditos_NC As Double
    Public Property Creditos_NC() As Double
        Get
            Return _Creditos_NC
        End Get
        Set(ByVal value As Double)
            _Creditos_NC = value
        End Set
    End Property

    Private _Devoluciones_NC As Double
    Public Property Devoluciones_NC() As Double
        Get
            Return _Devoluciones_NC
        End Get
        Set(ByVal value As Double)
            _Devoluciones_NC = value
        End Set
    End Property

    Private _Notas_Credito_NC As Double
    Public Property Notas_Credito_NC() As Double
        Get
            Return _Notas_Credito_NC
        End Get
        Set(ByVal value As Double)
            _Notas_Credito_NC = value
        End Set
    End Property

    Private _No_Creditos_NC As Integer
    Public Property No_Creditos_NC() As Integer
        Get
            Return _No_Creditos_NC
        End Get
        Set(ByVal value As Integer)
            _No_Creditos_NC = value
        End Set
    End Property

    Private _No_Devoluciones_NC As Integer
    Public Property No_Devoluciones_NC() As Integer
        Get
            Return _No_Devoluciones_NC
        End Get
        Set(ByVal value As Integer)
            _No_Devoluciones_NC = value
        End Set
    End Property

    Private _No_Notas_Credito_NC As Integer
    Public Property No_Notas_Credito_NC() As Integer
        Get
            Return _No_Notas_Credito_NC
        End Get
        Set(ByVal value As Integer)
            _No_Notas_Credito_NC = value
        End Set
    End Property

    Private _No_Contados_NC As Integer
    Public Property No_Contados_NC() As Integer
        Get
            Return _No_Contados_NC
        End Get
        Set(ByVal value As Integer)
            _No_Contados_NC = value
        End Set
    End Property

    'Tipo de Comprobante Nota DE Debito

    Private _Articulos_Cant_ND As Integer
    ''' <summary>
    ''' The ND block is the last of the five and follows the same thirteen-field layout with the ND
    ''' suffix.
    ''' </summary>
    Public Property Articulos_Cant_ND() As Integer
        Get
            Return _Articulos_Cant_ND
        End Get
        Set(ByVal value As Integer)
            _Articulos_Cant_ND = value
        End Set
    End Property

    Private _Exento_ND As Double
    Public Property Exento_ND() As Double
        Get
            Return _Exento_ND
        End Get
        Set(ByVal value As Double)
            _Exento_ND = value
        End Set
    End Property

    Private _Gravado_ND As Double
    Public Property Gravado_ND() As Double
        Get
            Return _Gravado_ND
        End Get
        Set(ByVal value As Double)
            _Gravado_ND = value
        End Set
    End Property

    Private _Descuento_ND As Double
    Public Property Descuento_ND() As Double
        Get
            Return _Descuento_ND
        End Get
        Set(ByVal value As Double)
            _Descuento_ND = value
        End Set
    End Property

    Private _Impuesto_ND As Double
    Public Property Impuesto_ND() As Double
        Get
            Return _Impuesto_ND
        End Get
        Set(ByVal value As Double)
            _Impuesto_ND = value
        End Set
    End Property

    Private _Redondeo_ND As Double
    Public Property Redondeo_ND() As Double
        Get
            Return _Redondeo_ND
        End Get
        Set(ByVal value As Double)
            _Redondeo_ND = value
        End Set
    End Property

    Private _Creditos_ND As Double
    Public Property Creditos_ND() As Double
        Get
            Return _Creditos_ND
        End Get
        Set(ByVal value As Double)
            _Creditos_ND = value
        End Set
    End Property

    Private _Devoluciones_ND As Double
    Public Property Devoluciones_ND() As Double
        Get
            Return _Devoluciones_ND
        End Get
        Set(ByVal value As Double)
            _Devoluciones_ND = value
        End Set
    End Property

    Private _Notas_Credito_ND As Double
    Public Property Notas_Credito_ND() As Double
        Get
            Return _Notas_Credito_ND
        End Get
        Set(ByVal value As Double)
            _Notas_Credito_ND = value
        End Set
    End Property

    Private _No_Creditos_ND As Integer
    Public Property No_Creditos_ND() As Integer
        Get
            Return _No_Creditos_ND
        End Get
        Set(ByVal value As Integer)
            _No_Creditos_ND = value
        End Set
    End Property

    Private _No_Devoluciones_ND As Integer
    Public Property No_Devoluciones_ND() As Integer
        Get
            Return _No_Devoluciones_ND
        End Get
        Set(ByVal value As Integer)
            _No_Devoluciones_ND = value
        End Set
    End Property

    Private _No_Notas_Credito_ND As Integer
    Public Property No_Notas_Credito_ND() As Integer
        Get
            Return _No_Notas_Credito_ND
        End Get
        Set(ByVal value As Integer)
            _No_Notas_Credito_ND = value
        End Set
    End Property

    Private _No_Contados_ND As Integer
    Public Property No_Contados_ND() As Integer
        Get
            Return _No_Contados_ND
        End Get
        Set(ByVal value As Integer)
            _No_Contados_ND = value
        End Set
    End Property

    ''' <summary>
    ''' Declared with no As clause, this field has type Object, which compiles only with Option
    ''' Strict Off. The setter stores the incoming Double in it as a boxed value.
    ''' </summary>
    Private _Servicio_Impuesto_Devuelto
    ''' <summary>
    ''' The getter converts whatever the field holds to Double. Before Initialize runs, the field
    ''' holds Nothing, and the getter then returns 0.
    ''' </summary>
    Public Property Servicio_Impuesto_Devuelto() As Double
        Get
            Return _Servicio_Impuesto_Devuelto
        End Get
        Set(ByVal value As Double)
            ' Each assignment boxes the Double into a new object. From the first set onward, the
            ' field's stored type matches the property's Double.
            _Servicio_Impuesto_Devuelto = value
        End Set
    End Property

    ' Part 020: Cierre_En_Local, the close made at the branch.
    Public Property En_Local As Boolean
End Class
End Namespace
