' Holds one branch's settings as a plain in-memory record. Callers set each value through its
' property and read it back later; the class itself loads, saves and checks nothing. Setters store
' the given value unchanged and getters return the stored one, so ranges, defaults and consistency
' between related settings are left to the code that fills and reads the object. Fields not yet
' assigned keep the language defaults: 0 for numbers, False for flags, Nothing for strings and
' Date.MinValue for dates. Many backing fields are Protected, so a derived class can read or write
' them directly without going through the properties.
namespace WELVAVEX.AccesoTablas
''' <summary>
''' Each instance is independent because no Shared member is declared, so two branches loaded side
''' by side never see each other's values. No constructor is declared, so a new instance starts with
''' all fields, including the auto-implemented one at the end, at their defaults until the caller
''' assigns them.
''' </summary>
Public Class TRegParamSucursal

    ''' <summary>
    ''' This backing store for Bodega_Apartados is Private, unlike the Protected fields further
    ''' down, so a derived class must go through the property to change it. It holds any Integer: 0
    ''' is both the initial value and a storable code, so this object alone cannot tell an unset
    ''' warehouse from warehouse 0.
    ''' </summary>
    Private _Bodega_Apartados As Integer
    Public Property Bodega_Apartados() As Integer
        Get
            Return (_Bodega_Apartados)
        End Get
        Set(ByVal Value As Integer)
            _Bodega_Apartados = Value
        End Set
    End Property

    ''' <summary>
    ''' Empresa and Sucursal are separate Integers. Nothing here ties a branch number to a company
    ''' number, so a caller can store a Sucursal that belongs to a different Empresa without any
    ''' error being raised.
    ''' </summary>
    Private _Empresa As Integer
    Public Property Empresa() As Integer
        Get
            Return (_Empresa)
        End Get
        Set(ByVal Value As Integer)
            _Empresa = Value
        End Set
    End Property

    Private _Sucursal As Integer
    Public Property Sucursal() As Integer
        Get
            Return (_Sucursal)
        End Get
        Set(ByVal Value As Integer)
            _Sucursal = Value
        End Set
    End Property

    ''' <summary>
    ''' The name strings start as Nothing rather than an empty string. Concatenating them before
    ''' they are assigned works in VB, but calling a String member such as Length on them at that
    ''' point raises a NullReferenceException.
    ''' </summary>
    Private _Empresa_Nombre As String
    Public Property Empresa_Nombre() As String
        Get
            Return (_Empresa_Nombre)
        End Get
        Set(ByVal Value As String)
            _Empresa_Nombre = Value
        End Set
    End Property

    Private _Sucursal_Nombre As String
    Public Property Sucursal_Nombre() As String
        Get
            Return (_Sucursal_Nombre)
        End Get
        Set(ByVal Value As String)
            _Sucursal_Nombre = Value
        End Set
    End Property

    ''' <summary>
    ''' Holds whatever TTipoDoc the caller assigned, and the getter hands that same stored value
    ''' back with no lookup or conversion. Any defaulting of the document type happens outside this
    ''' class.
    ''' </summary>
    Private _Documento_Default As TTipoDoc
    Public Property Documento_Default() As TTipoDoc
        Get
            Return (_Documento_Default)
        End Get
        Set(ByVal Value As TTipoDoc)
            _Documento_Default = Value
        End Set
    End Property

    ''' <summary>
    ''' Cliente_Default and Vendedor_Default are plain Integer codes. Because 0 is also the initial
    ''' value of the field, a stored 0 cannot be told apart from "never assigned" using this object
    ''' alone.
    ''' </summary>
    Private _Cliente_Default As Integer
    Public Property Cliente_Default() As Integer
        Get
            Return (_Cliente_Default)
        End Get
        Set(ByVal Value As Integer)
            _Cliente_Default = Value
        End Set
    End Property

    Private _Vendedor_Default As Integer
    Public Property Vendedor_Default() As Integer
        Get
            Return (_Vendedor_Default)
        End Get
        Set(ByVal Value As Integer)
            _Vendedor_Default = Value
        End Set
    End Property

    ''' <summary>
    ''' Stored as free text. Nothing here parses or splits it, so whatever format the readers of
    ''' Pagos_Facturacion and Pagos_Apartados expect must be kept by the code that sets them.
    ''' </summary>
    Private _Pagos_Facturacion As String
    Public Property Pagos_Facturacion() As String
        Get
            Return (_Pagos_Facturacion)
        End Get
        Set(ByVal Value As String)
            _Pagos_Facturacion = Value
        End Set
    End Property

    Private _Pagos_Apartados As String
    Public Property Pagos_Apartados() As String
        Get
            Return (_Pagos_Apartados)
        End Get
        Set(ByVal Value As String)
            _Pagos_Apartados = Value
        End Set
    End Property

    ''' <summary>
    ''' Stores the ManejoExistenciaApartado value it is given. The class applies no rule based on
    ''' it, so any behavior tied to this choice lives in the callers that read it.
    ''' </summary>
    Private _Politica_Existencia_Apartado As ManejoExistenciaApartado
    Public Property Politica_Existencia_Apartado() As ManejoExistenciaApartado
        Get
            Return (_Politica_Existencia_Apartado)
        End Get
        Set(ByVal Value As ManejoExistenciaApartado)
            _Politica_Existencia_Apartado = Value
        End Set
    End Property

    ''' <summary>
    ''' Fecha_Vencimiento_Apartado and Dias_Vencimiento_Apartado are stored separately and are not
    ''' kept in step. Setting the day count to 30 leaves the date as it was, and setting the date
    ''' leaves the count unchanged. Until assigned, the date reads as Date.MinValue.
    ''' </summary>
    Private _Fecha_Vencimiento_Apartado As Date
    Public Property Fecha_Vencimiento_Apartado() As Date
        Get
            Return (_Fecha_Vencimiento_Apartado)
        End Get
        Set(ByVal Value As Date)
            _Fecha_Vencimiento_Apartado = Value
        End Set
    End Property

    Private _Dias_Vencimiento_Apartado As Integer
    Public Property Dias_Vencimiento_Apartado() As Integer
        Get
            Return (_Dias_Vencimiento_Apartado)
        End Get
        Set(ByVal Value As Integer)
            _Dias_Vencimiento_Apartado = Value
        End Set
    End Property

    ''' <summary>
    ''' The field keeps the long name _Plazo_Dias_Extension_Apartado while the property is published
    ''' as Plazo_Dias_Extension_Apto. A text search for one name will not find the other, so rename
    ''' both together if either changes.
    ''' </summary>
    Private _Plazo_Dias_Extension_Apartado As Integer
    Public Property Plazo_Dias_Extension_Apto() As Integer
        Get
            Return (_Plazo_Dias_Extension_Apartado)
        End Get
        Set(ByVal Value As Integer)
            _Plazo_Dias_Extension_Apartado = Value
        End Set
    End Property


    ''' <summary>
    ''' Facturacion_Negativa and Marcar_Facturacion_Negativa are independent flags. Nothing here
    ''' stops Marcar_Facturacion_Negativa from being True while Facturacion_Negativa is False, so
    ''' callers that need the pair to agree must check both.
    ''' </summary>
    Private _Facturacion_Negativa As Boolean
    Public Property Facturacion_Negativa() As Boolean
        Get
            Return (_Facturacion_Negativa)
        End Get
        Set(ByVal Value As Boolean)
            _Facturacion_Negativa = Value
        End Set
    End Property

    Private _Marcar_Facturacion_Negativa As Boolean
    Public Property Marcar_Facturacion_Negativa() As Boolean
        Get
            Return (_Marcar_Facturacion_Negativa)
        End Get
        Set(ByVal Value As Boolean)
            _Marcar_Facturacion_Negativa = Value
        End Set
    End Property

    ''' <summary>
    ''' The flags from here through NotasCreditoDeOtrasSucursales are stored independently and start
    ''' as False. Setting one never changes another, so each has to be assigned explicitly when the
    ''' object is filled.
    ''' </summary>
    Private _DevolucionesDeOtrasSucursales As Boolean
    Public Property DevolucionesDeOtrasSucursales() As Boolean
        Get
            Return (_DevolucionesDeOtrasSucursales)
        End Get
        Set(ByVal Value As Boolean)
            _DevolucionesDeOtrasSucursales = Value
        End Set
    End Property

    Private _RembolsoEnDevoluciones As Boolean
    Public Property RembolsoEnDevoluciones() As Boolean
        Get
            Return (_RembolsoEnDevoluciones)
        End Get
        Set(ByVal Value As Boolean)
            _RembolsoEnDevoluciones = Value
        End Set
    End Property

    Private _VerificarDevolucionContraFactura As Boolean
    Public Property VerificarDevolucionContraFactura() As Boolean
        Get
            Return (_VerificarDevolucionContraFactura)
        End Get
        Set(ByVal Value As Boolean)
            _VerificarDevolucionContraFactura = Value
        End Set
    End Property

    Private _NotasCreditoDeOtrasSucursales As Boolean
    Public Property NotasCreditoDeOtrasSucursales() As Boolean
        Get
            Return (_NotasCreditoDeOtrasSucursales)
        End Get
        Set(ByVal Value As Boolean)
            _NotasCreditoDeOtrasSucursales = Value
        End Set
    End Property

    ''' <summary>
    ''' EsPorcentaje_AbonoInicial and Monto_AbonoInicial are set separately, and no check here ties
    ''' one to the other. A caller could store True with an amount of 150 and the object keeps both
    ''' values unchanged.
    ''' </summary>
    Private _EsPorcentaje_AbonoInicial As Boolean
    Public Property EsPorcentaje_AbonoInicial() As Boolean
        Get
            Return (_EsPorcentaje_AbonoInicial)
        End Get
        Set(ByVal Value As Boolean)
            _EsPorcentaje_AbonoInicial = Value
        End Set
    End Property

    ''' <summary>
    ''' Held as a Double, so amounts such as 0.1 are binary floating point. Adding 0.1 ten times
    ''' gives 0.9999999999999999 rather than exactly 1, which matters if callers compare totals
    ''' built from this value for equality.
    ''' </summary>
    Private _Monto_AbonoInicial As Double
    Public Property Monto_AbonoInicial() As Double
        Get
            Return (_Monto_AbonoInicial)
        End Get
        Set(ByVal Value As Double)
            _Monto_AbonoInicial = Value
        End Set
    End Property

    ''' <summary>
    ''' Bodega_Facturacion, Bodega_Recepcion_Mercaderia and Bodega_Danado are separate Integer codes
    ''' that may hold the same number. Nothing here requires them to differ or checks them against
    ''' Bodega_Apartados.
    ''' </summary>
    Private _Bodega_Facturacion As Integer
    Public Property Bodega_Facturacion() As Integer
        Get
            Return (_Bodega_Facturacion)
        End Get
        Set(ByVal Value As Integer)
            _Bodega_Facturacion = Value
        End Set
    End Property

    Private _Bodega_Recepcion_Mercaderia As Integer
    Public Property Bodega_Recepcion_Mercaderia() As Integer
        Get
            Return (_Bodega_Recepcion_Mercaderia)
        End Get
        Set(ByVal Value As Integer)
            _Bodega_Recepcion_Mercaderia = Value
        End Set
    End Property

    Private _Bodega_Danado As Integer
    Public Property Bodega_Danado() As Integer
        Get
            Return (_Bodega_Danado)
        End Get
        Set(ByVal Value As Integer)
            _Bodega_Danado = Value
        End Set
    End Property

    ''' <summary>
    ''' Libreria_Redondeo is an Integer while Factor_Redondeo further down is a Double. The two are
    ''' stored independently, and this class applies neither of them to any amount.
    ''' </summary>
    Private _Libreria_Redondeo As Integer
    Public Property Libreria_Redondeo() As Integer
        Get
            Return (_Libreria_Redondeo)
        End Get
        Set(ByVal Value As Integer)
            _Libreria_Redondeo = Value
        End Set
    End Property

    ''' <summary>
    ''' Orden_Bodega_Detalle and Corte_Picking_Detalle are kept as raw strings. No format is
    ''' enforced on set, and both read as Nothing until assigned.
    ''' </summary>
    Private _Orden_Bodega_Detalle As String
    Public Property Orden_Bodega_Detalle() As String
        Get
            Return (_Orden_Bodega_Detalle)
        End Get
        Set(ByVal Value As String)
            _Orden_Bodega_Detalle = Value
        End Set
    End Property

    Private _Corte_Picking_Detalle As String
    Public Property Corte_Picking_Detalle() As String
        Get
            Return (_Corte_Picking_Detalle)
        End Get
        Set(ByVal Value As String)
            _Corte_Picking_Detalle = Value
        End Set
    End Property

    ''' <summary>
    ''' The three ABC percentages are stored as given. Nothing here checks that they fall in a range
    ''' or add up to a total, so 50, 30 and 30 are accepted together just as 50, 30 and 20 are.
    ''' </summary>
    Private _Porcentaje_A As Double
    Public Property Porcentaje_A() As Double
        Get
            Return (_Porcentaje_A)
        End Get
        Set(ByVal Value As Double)
            _Porcentaje_A = Value
        End Set
    End Property

    Private _Porcentaje_B As Double
    Public Property Porcentaje_B() As Double
        Get
            Return (_Porcentaje_B)
        End Get
        Set(ByVal Value As Double)
            _Porcentaje_B = Value
        End Set
    End Property

    Private _Porcentaje_C As Double
    Public Property Porcentaje_C() As Double
        Get
            Return (_Porcentaje_C)
        End Get
        Set(ByVal Value As Double)
            _Porcentaje_C = Value
        End Set
    End Property

    ''' <summary>
    ''' ABC_Meses and ABC_Tipo are plain Integers with no bounds. A count of 0 or a negative number
    ''' is stored as is, and any code that divides by ABC_Meses would have to guard against 0
    ''' itself.
    ''' </summary>
    Private _ABC_Meses As Integer
    Public Property ABC_Meses() As Integer
        Get
            Return (_ABC_Meses)
        End Get
        Set(ByVal Value As Integer)
            _ABC_Meses = Value
        End Set
    End Property

    Private _ABC_Tipo As Integer
    Public Property ABC_Tipo() As Integer
        Get
            Return (_ABC_Tipo)
        End Get
        Set(ByVal Value As Integer)
            _ABC_Tipo = Value
        End Set
    End Property

    ''' <summary>
    ''' ABC_Padre_Hereda_Hijo and ABC_Calcular_Hijo are independent flags. Setting one to True does
    ''' not change the other.
    ''' </summary>
    Private _ABC_Padre_Hereda_Hijo As Boolean
    Public Property ABC_Padre_Hereda_Hijo() As Boolean
        Get
            Return (_ABC_Padre_Hereda_Hijo)
        End Get
        Set(ByVal Value As Boolean)
            _ABC_Padre_Hereda_Hijo = Value
        End Set
    End Property

    ''' <summary>
    ''' The backing field is plural (_ABC_Calcular_Hijos) while the property is singular
    ''' (ABC_Calcular_Hijo). Both names refer to the same stored flag.
    ''' </summary>
    Private _ABC_Calcular_Hijos As Boolean
    Public Property ABC_Calcular_Hijo() As Boolean
        Get
            Return (_ABC_Calcular_Hijos)
        End Get
        Set(ByVal Value As Boolean)
            _ABC_Calcular_Hijos = Value
        End Set
    End Property

    ''' <summary>
    ''' Aduana_Compra holds an Integer code with no lookup or validation in this class.
    ''' </summary>
    Private _Aduana_Compra As Integer
    Public Property Aduana_Compra() As Integer
        Get
            Return (_Aduana_Compra)
        End Get
        Set(ByVal Value As Integer)
            _Aduana_Compra = Value
        End Set
    End Property

    ''' <summary>
    ''' VentaBajoCosto is a plain flag that starts as False. The class computes no cost comparison
    ''' from it.
    ''' </summary>
    Private _VentaBajoCosto As Boolean
    Public Property VentaBajoCosto() As Boolean
        Get
            Return (_VentaBajoCosto)
        End Get
        Set(ByVal Value As Boolean)
            _VentaBajoCosto = Value
        End Set
    End Property

    ''' <summary>
    ''' The maximum amounts here are Doubles and CantidadMaximaXLinea is an Integer. None of them is
    ''' compared with another inside this class. Because 0 is both the initial value and a storable
    ''' limit, callers cannot tell an unset limit from a zero limit using this object alone.
    ''' </summary>
    Private _Monto_Maximo_Facturado As Double
    Public Property Monto_Maximo_Facturado() As Double
        Get
            Return (_Monto_Maximo_Facturado)
        End Get
        Set(ByVal Value As Double)
            _Monto_Maximo_Facturado = Value
        End Set
    End Property

    Private _CantidadMaximaXLinea As Integer
    Public Property CantidadMaximaXLinea() As Integer
        Get
            Return (_CantidadMaximaXLinea)
        End Get
        Set(ByVal Value As Integer)
            _CantidadMaximaXLinea = Value
        End Set
    End Property

    ''' <summary>
    ''' MontoMaximoCambioMoneda and MontoMaximoXLinea accept negative values as readily as positive
    ''' ones, since the setters store Value unchanged.
    ''' </summary>
    Private _MontoMaximoCambioMoneda As Double
    Public Property MontoMaximoCambioMoneda() As Double
        Get
            Return (_MontoMaximoCambioMoneda)
        End Get
        Set(ByVal Value As Double)
            _MontoMaximoCambioMoneda = Value
        End Set
    End Property

    Private _MontoMaximoXLinea As Double
    Public Property MontoMaximoXLinea() As Double
        Get
            Return (_MontoMaximoXLinea)
        End Get
        Set(ByVal Value As Double)
            _MontoMaximoXLinea = Value
        End Set
    End Property

    ''' <summary>
    ''' Descuento_Caja is a Double with no range enforced. Whether it holds a fraction such as 0.05
    ''' or a whole number such as 5 is not fixed here; it is whatever the filling code wrote.
    ''' </summary>
    Private _Descuento_Caja As Double
    Public Property Descuento_Caja() As Double
        Get
            Return (_Descuento_Caja)
        End Get
        Set(ByVal Value As Double)
            _Descuento_Caja = Value
        End Set
    End Property

    ''' <summary>
    ''' This field backs Mov_Inv_Default_Salida, whose property block sits further down. The
    ''' declarations and properties are interleaved, so the Mov_Inv_Default_Devolucion property
    ''' right after this line reads and writes _Mov_Inv_Default_Devolucion, which is declared below
    ''' it.
    ''' </summary>
    Private _Mov_Inv_Default_Salida As Integer ' Variable agregada para los movimientos de inventario
    Public Property Mov_Inv_Default_Devolucion() As Integer ' Variable agregada para los movimientos de inventario
        Get
            Return (_Mov_Inv_Default_Devolucion)
        End Get
        Set(ByVal Value As Integer)
            _Mov_Inv_Default_Devolucion = Value
        End Set
    End Property

    ''' <summary>
    ''' This field backs Mov_Inv_Default_Devolucion above. The Mov_Inv_Default_Salida property that
    ''' follows uses _Mov_Inv_Default_Salida, declared earlier, so if either block is moved or
    ''' renamed, keep each field paired with the property that reads it.
    ''' </summary>
    Private _Mov_Inv_Default_Devolucion As Integer ' Variable agregada para los movimientos de inventario
    Public Property Mov_Inv_Default_Salida() As Integer ' Variable agregada para los movimientos de inventario
        Get
            Return (_Mov_Inv_Default_Salida)
        End Get
        Set(ByVal Value As Integer)
            _Mov_Inv_Default_Salida = Value
        End Set
    End Property

    ''' <summary>
    ''' Manejo_Cortes_En_PV, Mostrar_Sugerido and Cambiar_Vend_Iniciar_Doc are independent flags
    ''' that start as False.
    ''' </summary>
    Private _Manejo_Cortes_En_PV As Boolean
    Public Property Manejo_Cortes_En_PV() As Boolean
        Get
            Return (_Manejo_Cortes_En_PV)
        End Get
        Set(ByVal Value As Boolean)
            _Manejo_Cortes_En_PV = Value
        End Set
    End Property

    Private _Mostrar_Sugerido As Boolean
    Public Property Mostrar_Sugerido() As Boolean
        Get
            Return (_Mostrar_Sugerido)
        End Get
        Set(ByVal Value As Boolean)
            _Mostrar_Sugerido = Value
        End Set
    End Property

    Private _Cambiar_Vend_Iniciar_Doc As Boolean
    Public Property Cambiar_Vend_Iniciar_Doc() As Boolean
        Get
            Return (_Cambiar_Vend_Iniciar_Doc)
        End Get
        Set(ByVal Value As Boolean)
            _Cambiar_Vend_Iniciar_Doc = Value
        End Set
    End Property

    ''' <summary>
    ''' From here on most backing fields are Protected rather than Private. A derived class can
    ''' change a value such as _Ticket1_Pie directly, and the change shows at once through the
    ''' public property, because the property reads that same field.
    ''' </summary>
    Protected _Ticket1_Pie As String
    Public Property Ticket1_Pie() As String
        Get
            Return (_Ticket1_Pie)
        End Get
        Set(ByVal Value As String)
            _Ticket1_Pie = Value
        End Set
    End Property

    Protected _Ticket2_Pie As String
    Public Property Ticket2_Pie() As String
        Get
            Return (_Ticket2_Pie)
        End Get
        Set(ByVal Value As String)
            _Ticket2_Pie = Value
        End Set
    End Property

    Protected _Ticket3_Pie As String
    Public Property Ticket3_Pie() As String
        Get
            Return (_Ticket3_Pie)
        End Get
        Set(ByVal Value As String)
            _Ticket3_Pie = Value
        End Set
    End Property

    Protected _Ticket4_Pie As String
    Public Property Ticket4_Pie() As String
        Get
            Return (_Ticket4_Pie)
        End Get
        Set(ByVal Value As String)
            _Ticket4_Pie = Value
        End Set
    End Property

    Protected _Ticket5_Pie As String
    Public Property Ticket5_Pie() As String
        Get
            Return (_Ticket5_Pie)
        End Get
        Set(ByVal Value As String)
            _Ticket5_Pie = Value
        End Set
    End Property

    ''' <summary>
    ''' The gift and receipt footer strings follow the same pattern as the numbered ticket footers.
    ''' Each holds independent text and starts as Nothing.
    ''' </summary>
    Protected _TicketRegalo_Pie As String
    Public Property TicketRegalo_Pie() As String
        Get
            Return (_TicketRegalo_Pie)
        End Get
        Set(ByVal Value As String)
            _TicketRegalo_Pie = Value
        End Set
    End Property

    Protected _TicketRecibo_Pie As String
    Public Property TicketRecibo_Pie() As String
        Get
            Return (_TicketRecibo_Pie)
        End Get
        Set(ByVal Value As String)
            _TicketRecibo_Pie = Value
        End Set
    End Property

    ''' <summary>
    ''' The copy counts accept any Integer, and nothing here stops 0 or -1. A loop such as For i = 1
    ''' To Ticket1_Copias would run zero times for either value, so callers that print copies should
    ''' expect that.
    ''' </summary>
    Protected _Ticket1_Copias As Integer
    Public Property Ticket1_Copias() As Integer
        Get
            Return (_Ticket1_Copias)
        End Get
        Set(ByVal Value As Integer)
            _Ticket1_Copias = Value
        End Set
    End Property

    Protected _Ticket2_Copias As Integer
    Public Property Ticket2_Copias() As Integer
        Get
            Return (_Ticket2_Copias)
        End Get
        Set(ByVal Value As Integer)
            _Ticket2_Copias = Value
        End Set
    End Property

    Protected _Ticket3_Copias As Integer
    Public Property Ticket3_Copias() As Integer
        Get
            Return (_Ticket3_Copias)
        End Get
        Set(ByVal Value As Integer)
            _Ticket3_Copias = Value
        End Set
    End Property

    Protected _Ticket4_Copias As Integer
    Public Property Ticket4_Copias() As Integer
        Get
            Return (_Ticket4_Copias)
        End Get
        Set(ByVal Value As Integer)
            _Ticket4_Copias = Value
        End Set
    End Property

    Protected _Ticket5_Copias As Integer
    Public Property Ticket5_Copias() As Integer
        Get
            Return (_Ticket5_Copias)
        End Get
        Set(ByVal Value As Integer)
            _Ticket5_Copias = Value
        End Set
    End Property

    ''' <summary>
    ''' Retiro_Copias is stored apart from the numbered ticket copy counts and is not derived from
    ''' any of them.
    ''' </summary>
    Protected _Retiro_Copias As Integer
    Public Property Retiro_Copias() As Integer
        Get
            Return (_Retiro_Copias)
        End Get
        Set(ByVal Value As Integer)
            _Retiro_Copias = Value
        End Set
    End Property


    ''' <summary>
    ''' Porcentaje_Maximo_Descuento is a Double with no bounds. Values above 100 or below 0 are
    ''' stored unchanged, so any limit check belongs to the caller.
    ''' </summary>
    Protected _Porcentaje_Maximo_Descuento As Double
    Public Property Porcentaje_Maximo_Descuento() As Double
        Get
            Return (_Porcentaje_Maximo_Descuento)
        End Get
        Set(ByVal Value As Double)
            _Porcentaje_Maximo_Descuento = Value
        End Set
    End Property

    ''' <summary>
    ''' Tipo_Venta_Permitida is an Integer code. No enumeration restricts it here, so any number is
    ''' accepted.
    ''' </summary>
    Private _Tipo_Venta_Permitida As Integer
    Public Property Tipo_Venta_Permitida() As Integer
        Get
            Return (_Tipo_Venta_Permitida)
        End Get
        Set(ByVal Value As Integer)
            _Tipo_Venta_Permitida = Value
        End Set
    End Property

    ''' <summary>
    ''' AplicarDescuentosApartados is a plain flag that starts as False.
    ''' </summary>
    Private _AplicarDescuentosApartados As Boolean
    Public Property AplicarDescuentosApartados() As Boolean
        Get
            Return (_AplicarDescuentosApartados)
        End Get
        Set(ByVal Value As Boolean)
            _AplicarDescuentosApartados = Value
        End Set
    End Property

    ''' <summary>
    ''' Imprimir_Totales_Factura_Otra_Moneda and Moneda_Imprimir_Totales are set separately. A
    ''' currency code can be stored while the flag is False, and the flag can be True while the code
    ''' is still 0.
    ''' </summary>
    Private _Imprimir_Totales_Factura_Otra_Moneda As Boolean
    Public Property Imprimir_Totales_Factura_Otra_Moneda() As Boolean
        Get
            Return (_Imprimir_Totales_Factura_Otra_Moneda)
        End Get
        Set(ByVal Value As Boolean)
            _Imprimir_Totales_Factura_Otra_Moneda = Value
        End Set
    End Property

    Private _Moneda_Imprimir_Totales As Integer
    Public Property Moneda_Imprimir_Totales() As Integer
        Get
            Return (_Moneda_Imprimir_Totales)
        End Get
        Set(ByVal Value As Integer)
            _Moneda_Imprimir_Totales = Value
        End Set
    End Property

    ''' <summary>
    ''' The field is _TicketRecibo_Copias but the property is Ticket_Recibo_Copias, with an extra
    ''' underscore. TicketRecibo_Pie above has no such underscore, so these two related settings do
    ''' not share a name pattern.
    ''' </summary>
    Protected _TicketRecibo_Copias As Integer
    Public Property Ticket_Recibo_Copias() As Integer
        Get
            Return (_TicketRecibo_Copias)
        End Get
        Set(ByVal Value As Integer)
            _TicketRecibo_Copias = Value
        End Set
    End Property

    ''' <summary>
    ''' The anulacion footer and its copy count form a pair stored independently. The footer starts
    ''' as Nothing and the count as 0.
    ''' </summary>
    Protected _Ticket_Anulacion_Apartado_Pie As String
    Public Property Ticket_Anulacion_Apartado_Pie() As String
        Get
            Return (_Ticket_Anulacion_Apartado_Pie)
        End Get
        Set(ByVal Value As String)
            _Ticket_Anulacion_Apartado_Pie = Value
        End Set
    End Property

    Protected _Ticket_Anulacion_Apartado_Copias As Integer
    Public Property Ticket_Anulacion_Apartado_Copias() As Integer
        Get
            Return (_Ticket_Anulacion_Apartado_Copias)
        End Get
        Set(ByVal Value As Integer)
            _Ticket_Anulacion_Apartado_Copias = Value
        End Set
    End Property

    ''' <summary>
    ''' Stored as given. No format check is done on set, so any string, including Nothing, is kept.
    ''' </summary>
    Protected _Email_Encargado_Facturacion As String
    Public Property Email_Encargado_Facturacion() As String
        Get
            Return (_Email_Encargado_Facturacion)
        End Get
        Set(ByVal Value As String)
            _Email_Encargado_Facturacion = Value
        End Set
    End Property

    ''' <summary>
    ''' Format_Ticket is an Integer code that any caller can set. The class maps it to no layout
    ''' itself.
    ''' </summary>
    Protected _Format_Ticket As Integer
    Public Property Format_Ticket() As Integer
        Get
            Return (_Format_Ticket)
        End Get
        Set(ByVal Value As Integer)
            _Format_Ticket = Value
        End Set
    End Property

    ''' <summary>
    ''' Factor_Redondeo is a Double held as given. The class rounds nothing with it, and a value of
    ''' 0 is accepted.
    ''' </summary>
    Protected _Factor_Redondeo As Double
    Public Property Factor_Redondeo() As Double
        Get
            Return (_Factor_Redondeo)
        End Get
        Set(ByVal Value As Double)
            _Factor_Redondeo = Value
        End Set
    End Property

    ''' <summary>
    ''' The three Display settings have different types (Boolean, Integer and String) and are stored
    ''' independently. Display_Precio_Venta can hold a code while Display_Mostrar_Precio_Maximo is
    ''' False.
    ''' </summary>
    Protected _Display_Mostrar_Precio_Maximo As Boolean
    Public Property Display_Mostrar_Precio_Maximo() As Boolean
        Get
            Return (_Display_Mostrar_Precio_Maximo)
        End Get
        Set(ByVal Value As Boolean)
            _Display_Mostrar_Precio_Maximo = Value
        End Set
    End Property

    Protected _Display_Precio_Venta As Integer
    Public Property Display_Precio_Venta() As Integer
        Get
            Return (_Display_Precio_Venta)
        End Get
        Set(ByVal Value As Integer)
            _Display_Precio_Venta = Value
        End Set
    End Property

    Protected _Display_Precio_Adicional As String
    Public Property Display_Precio_Adicional() As String
        Get
            Return (_Display_Precio_Adicional)
        End Get
        Set(ByVal Value As String)
            _Display_Precio_Adicional = Value
        End Set
    End Property

    ''' <summary>
    ''' Parametrizado is a plain flag. It does not become True when other properties are assigned,
    ''' so a caller that relies on it must set it explicitly after filling the object.
    ''' </summary>
    Protected _Parametrizado As Boolean
    Public Property Parametrizado() As Boolean
        Get
            Return (_Parametrizado)
        End Get
        Set(ByVal Value As Boolean)
            _Parametrizado = Value
        End Set
    End Property

    ''' <summary>
    ''' Tiempo_Monitoreo_Express is an Integer with no unit fixed in this class; its unit is
    ''' whatever the code that sets it uses.
    ''' </summary>
    Protected _Tiempo_Monitoreo_Express As Integer
    Public Property Tiempo_Monitoreo_Express() As Integer
        Get
            Return (_Tiempo_Monitoreo_Express)
        End Get
        Set(ByVal Value As Integer)
            _Tiempo_Monitoreo_Express = Value
        End Set
    End Property

    ''' <summary>
    ''' The picking flags here and the Picking_* flags further down are separate settings, and this
    ''' class keeps no link between them.
    ''' </summary>
    Protected _Preventa_PickingList As Boolean
    Public Property Preventa_PickingList() As Boolean
        Get
            Return (_Preventa_PickingList)
        End Get
        Set(ByVal Value As Boolean)
            _Preventa_PickingList = Value
        End Set
    End Property

    Protected _Punto_Venta_PickingList As Boolean
    Public Property Punto_Venta_PickingList() As Boolean
        Get
            Return (_Punto_Venta_PickingList)
        End Get
        Set(ByVal Value As Boolean)
            _Punto_Venta_PickingList = Value
        End Set
    End Property

    Protected _Solicita_Cant_Art_Fact_Prev As Boolean
    Public Property Solicita_Cant_Art_Fact_Prev() As Boolean
        Get
            Return (_Solicita_Cant_Art_Fact_Prev)
        End Get
        Set(ByVal Value As Boolean)
            _Solicita_Cant_Art_Fact_Prev = Value
        End Set
    End Property

    ''' <summary>
    ''' The three search visibility flags and Activar_Busqueda_Lectura_Codigo are independent and
    ''' start as False.
    ''' </summary>
    Protected _Ver_Articulos_Sustitutos_Busqueda As Boolean
    Public Property Ver_Articulos_Sustitutos_Busqueda() As Boolean
        Get
            Return (_Ver_Articulos_Sustitutos_Busqueda)
        End Get
        Set(ByVal Value As Boolean)
            _Ver_Articulos_Sustitutos_Busqueda = Value
        End Set
    End Property

    Protected _Ver_Articulos_Sugeridos_Busqueda As Boolean
    Public Property Ver_Articulos_Sugeridos_Busqueda() As Boolean
        Get
            Return (_Ver_Articulos_Sugeridos_Busqueda)
        End Get
        Set(ByVal Value As Boolean)
            _Ver_Articulos_Sugeridos_Busqueda = Value
        End Set
    End Property

    Protected _Ver_Incentivos_Busqueda As Boolean
    Public Property Ver_Incentivos_Busqueda() As Boolean
        Get
            Return (_Ver_Incentivos_Busqueda)
        End Get
        Set(ByVal Value As Boolean)
            _Ver_Incentivos_Busqueda = Value
        End Set
    End Property

    Protected _Activar_Busqueda_Lectura_Codigo As Boolean
    Public Property Activar_Busqueda_Lectura_Codigo() As Boolean
        Get
            Return (_Activar_Busqueda_Lectura_Codigo)
        End Get
        Set(ByVal Value As Boolean)
            _Activar_Busqueda_Lectura_Codigo = Value
        End Set
    End Property

    ''' <summary>
    ''' Recibo_CXC_Copias, like the other copy counts, accepts any Integer, including 0 and
    ''' negatives.
    ''' </summary>
    Protected _Recibo_CXC_Copias As Integer
    Public Property Recibo_CXC_Copias() As Integer
        Get
            Return (_Recibo_CXC_Copias)
        End Get
        Set(ByVal Value As Integer)
            _Recibo_CXC_Copias = Value
        End Set
    End Property

    ''' <summary>
    ''' Tipo_Precio_Sucursal is an Integer code with no validation on set.
    ''' </summary>
    Protected _Tipo_Precio_Sucursal As Integer
    Public Property Tipo_Precio_Sucursal() As Integer
        Get
            Return (_Tipo_Precio_Sucursal)
        End Get
        Set(ByVal Value As Integer)
            _Tipo_Precio_Sucursal = Value
        End Set
    End Property

    ''' <summary>
    ''' Permite_Otorgar_Regalias does not gate the Regalia values below. Mov_Inv_Regalia,
    ''' Regalia_Sucursal_Destino and Regalia_Bodega_Destino can be set and read while it is False.
    ''' </summary>
    Protected _Permite_Otorgar_Regalias As Boolean
    Public Property Permite_Otorgar_Regalias() As Boolean
        Get
            Return (_Permite_Otorgar_Regalias)
        End Get
        Set(ByVal Value As Boolean)
            _Permite_Otorgar_Regalias = Value
        End Set
    End Property

    Protected _Mov_Inv_Regalia As Integer
    Public Property Mov_Inv_Regalia() As Integer
        Get
            Return (_Mov_Inv_Regalia)
        End Get
        Set(ByVal Value As Integer)
            _Mov_Inv_Regalia = Value
        End Set
    End Property

    ''' <summary>
    ''' Regalia_Sucursal_Destino is not compared with Sucursal, so the destination can equal the
    ''' current branch.
    ''' </summary>
    Protected _Regalia_Sucursal_Destino As Integer
    Public Property Regalia_Sucursal_Destino() As Integer
        Get
            Return (_Regalia_Sucursal_Destino)
        End Get
        Set(ByVal Value As Integer)
            _Regalia_Sucursal_Destino = Value
        End Set
    End Property

    Protected _Regalia_Bodega_Destino As Integer
    Public Property Regalia_Bodega_Destino() As Integer
        Get
            Return (_Regalia_Bodega_Destino)
        End Get
        Set(ByVal Value As Integer)
            _Regalia_Bodega_Destino = Value
        End Set
    End Property

    ''' <summary>
    ''' No_Aplica_Vendedor_Defecto and Vendedor_Default are stored apart. Setting this flag leaves
    ''' Vendedor_Default unchanged.
    ''' </summary>
    Protected _No_Aplica_Vendedor_Defecto As Boolean
    Public Property No_Aplica_Vendedor_Defecto() As Boolean
        Get
            Return (_No_Aplica_Vendedor_Defecto)
        End Get
        Set(ByVal Value As Boolean)
            _No_Aplica_Vendedor_Defecto = Value
        End Set
    End Property

    ''' <summary>
    ''' Latitud and Longitud are strings, so no numeric range check happens on set. A value like
    ''' "abc" is stored just as "12.5" is. Any conversion to a number is up to the reader, and its
    ''' result depends on the culture's decimal separator.
    ''' </summary>
    Protected _Latitud As String
    Public Property Latitud() As String
        Get
            Return (_Latitud)
        End Get
        Set(ByVal Value As String)
            _Latitud = Value
        End Set
    End Property

    Protected _Longitud As String
    Public Property Longitud() As String
        Get
            Return (_Longitud)
        End Get
        Set(ByVal Value As String)
            _Longitud = Value
        End Set
    End Property

    ''' <summary>
    ''' Maximo_Monto_Acumulado is a String although the other maximum amounts are Doubles. Readers
    ''' must convert it, and text like "1,000.50" parses differently depending on the culture in
    ''' use.
    ''' </summary>
    Protected _Maximo_Monto_Acumulado As String
    Public Property Maximo_Monto_Acumulado() As String
        Get
            Return (_Maximo_Monto_Acumulado)
        End Get
        Set(ByVal Value As String)
            _Maximo_Monto_Acumulado = Value
        End Set
    End Property

    Protected _Solicita_Tipo_Impresion As Boolean
    Public Property Solicita_Tipo_Impresion() As Boolean
        Get
            Return (_Solicita_Tipo_Impresion)
        End Get
        Set(ByVal Value As Boolean)
            _Solicita_Tipo_Impresion = Value
        End Set
    End Property

    ''' <summary>
    ''' The field is named _Display_Codigo_Interno_Busqueda but the property is
    ''' Ver_Codigo_Interno_Busqueda. Both refer to the same flag.
    ''' </summary>
    Protected _Display_Codigo_Interno_Busqueda As Boolean
    Public Property Ver_Codigo_Interno_Busqueda() As Boolean
        Get
            Return (_Display_Codigo_Interno_Busqueda)
        End Get
        Set(ByVal Value As Boolean)
            _Display_Codigo_Interno_Busqueda = Value
        End Set
    End Property

    ''' <summary>
    ''' The flags from here through Devolucion_Autom_Entradas are independent and start as False.
    ''' None is derived from another.
    ''' </summary>
    Protected _Ajuste_Produccion_Post_Venta As Boolean
    Public Property Ajuste_Produccion_Post_Venta() As Boolean
        Get
            Return (_Ajuste_Produccion_Post_Venta)
        End Get
        Set(ByVal Value As Boolean)
            _Ajuste_Produccion_Post_Venta = Value
        End Set
    End Property

    Protected _Solicita_TipoDocumento As Boolean
    Public Property Solicita_TipoDocumento() As Boolean
        Get
            Return (_Solicita_TipoDocumento)
        End Get
        Set(ByVal Value As Boolean)
            _Solicita_TipoDocumento = Value
        End Set
    End Property

    Protected _Siempre_Local As Boolean
    Public Property Siempre_Local() As Boolean
        Get
            Return (_Siempre_Local)
        End Get
        Set(ByVal Value As Boolean)
            _Siempre_Local = Value
        End Set
    End Property

    Protected _Escaneo_Preventa_Local_Articulos As Boolean
    Public Property Escaneo_Preventa_Local_Articulos() As Boolean
        Get
            Return (_Escaneo_Preventa_Local_Articulos)
        End Get
        Set(ByVal Value As Boolean)
            _Escaneo_Preventa_Local_Articulos = Value
        End Set
    End Property

    Protected _Bonificacion_Cobra_Impuestos As Boolean
    Public Property Bonificacion_Cobra_Impuestos() As Boolean
        Get
            Return (_Bonificacion_Cobra_Impuestos)
        End Get
        Set(ByVal Value As Boolean)
            _Bonificacion_Cobra_Impuestos = Value
        End Set
    End Property

    Protected _Devolucion_Autom_Entradas As Boolean
    Public Property Devolucion_Autom_Entradas() As Boolean
        Get
            Return (_Devolucion_Autom_Entradas)
        End Get
        Set(ByVal Value As Boolean)
            _Devolucion_Autom_Entradas = Value
        End Set
    End Property


    ''' <summary>
    ''' Monto_Optimo_Inventario, Cantidad_MaximaABC, Inventario_Seguridad and Dias_Reabastecimiento
    ''' are Doubles stored unchanged. None is computed from the others here, so changing
    ''' Inventario_Seguridad does not alter Monto_Optimo_Inventario.
    ''' </summary>
    Protected _Monto_Optimo_Inventario As Double
    Public Property Monto_Optimo_Inventario() As Double
        Get
            Return (_Monto_Optimo_Inventario)
        End Get
        Set(ByVal Value As Double)
            _Monto_Optimo_Inventario = Value
        End Set
    End Property

    ''' <summary>
    ''' Consulta_Existencia_Relacion and Consulta_Existencia_Ubicacion are kept as raw text with no
    ''' format enforced.
    ''' </summary>
    Protected _Consulta_Existencia_Relacion As String
    Public Property Consulta_Existencia_Relacion() As String
        Get
            Return (_Consulta_Existencia_Relacion)
        End Get
        Set(ByVal Value As String)
            _Consulta_Existencia_Relacion = Value
        End Set
    End Property

    Protected _Consulta_Existencia_Ubicacion As String
    Public Property Consulta_Existencia_Ubicacion() As String
        Get
            Return (_Consulta_Existencia_Ubicacion)
        End Get
        Set(ByVal Value As String)
            _Consulta_Existencia_Ubicacion = Value
        End Set
    End Property

    Protected _Cantidad_MaximaABC As Double
    Public Property Cantidad_MaximaABC() As Double
        Get
            Return (_Cantidad_MaximaABC)
        End Get
        Set(ByVal Value As Double)
            _Cantidad_MaximaABC = Value
        End Set
    End Property

    Protected _Inventario_Seguridad As Double
    Public Property Inventario_Seguridad() As Double
        Get
            Return (_Inventario_Seguridad)
        End Get
        Set(ByVal Value As Double)
            _Inventario_Seguridad = Value
        End Set
    End Property

    ''' <summary>
    ''' Dias_Reabastecimiento is a Double, so a fractional value such as 2.5 days is stored exactly
    ''' as given.
    ''' </summary>
    Protected _Dias_Reabastecimiento As Double
    Public Property Dias_Reabastecimiento() As Double
        Get
            Return (_Dias_Reabastecimiento)
        End Get
        Set(ByVal Value As Double)
            _Dias_Reabastecimiento = Value
        End Set
    End Property

    ''' <summary>
    ''' Sucursal_Factura_Electronica is a String, separate from the Boolean Sucursal_Genera_FE
    ''' further down. Setting one does not change the other.
    ''' </summary>
    Protected _Sucursal_Factura_Electronica As String
    Public Property Sucursal_Factura_Electronica() As String
        Get
            Return (_Sucursal_Factura_Electronica)
        End Get
        Set(ByVal Value As String)
            _Sucursal_Factura_Electronica = Value
        End Set
    End Property

    Protected _Solicita_Tipo_Descuento_Inicia_Trans As Boolean
    Public Property Solicita_Tipo_Descuento_Inicia_Trans() As Boolean
        Get
            Return (_Solicita_Tipo_Descuento_Inicia_Trans)
        End Get
        Set(ByVal Value As Boolean)
            _Solicita_Tipo_Descuento_Inicia_Trans = Value
        End Set
    End Property

    Protected _Genera_CAI As Boolean
    Public Property Genera_CAI() As Boolean
        Get
            Return (_Genera_CAI)
        End Get
        Set(ByVal Value As Boolean)
            _Genera_CAI = Value
        End Set
    End Property

    ''' <summary>
    ''' Tipo_Lector_Huella is an Integer code with no validation on set.
    ''' </summary>
    Protected _Tipo_Lector_Huella As Integer
    Public Property Tipo_Lector_Huella() As Integer
        Get
            Return (_Tipo_Lector_Huella)
        End Get
        Set(ByVal Value As Integer)
            _Tipo_Lector_Huella = Value
        End Set
    End Property

    Protected _Picking_Audita As Boolean
    Public Property Picking_Audita() As Boolean
        Get
            Return (_Picking_Audita)
        End Get
        Set(ByVal Value As Boolean)
            _Picking_Audita = Value
        End Set
    End Property

    ''' <summary>
    ''' The three Picking_Hand_Held flags are independent. Picking_Hand_Held_Editar_Cantidad and
    ''' Picking_Hand_Held_Controlar_Ceros keep their values even while Picking_Hand_Held is False.
    ''' </summary>
    Protected _Picking_Hand_Held As Boolean
    Public Property Picking_Hand_Held() As Boolean
        Get
            Return (_Picking_Hand_Held)
        End Get
        Set(ByVal Value As Boolean)
            _Picking_Hand_Held = Value
        End Set
    End Property

    Protected _Picking_Hand_Held_Editar_Cantidad As Boolean
    Public Property Picking_Hand_Held_Editar_Cantidad() As Boolean
        Get
            Return (_Picking_Hand_Held_Editar_Cantidad)
        End Get
        Set(ByVal Value As Boolean)
            _Picking_Hand_Held_Editar_Cantidad = Value
        End Set
    End Property

    Protected _Picking_Hand_Held_Controlar_Ceros As Boolean
    Public Property Picking_Hand_Held_Controlar_Ceros() As Boolean
        Get
            Return (_Picking_Hand_Held_Controlar_Ceros)
        End Get
        Set(ByVal Value As Boolean)
            _Picking_Hand_Held_Controlar_Ceros = Value
        End Set
    End Property

    ''' <summary>
    ''' Visualizar_Monitor_PreVenta and Solicitar_Numeracion_Manual_PreVenta are independent flags
    ''' that start as False.
    ''' </summary>
    Protected _Visualizar_Monitor_PreVenta As Boolean
    Public Property Visualizar_Monitor_PreVenta() As Boolean
        Get
            Return (_Visualizar_Monitor_PreVenta)
        End Get
        Set(ByVal Value As Boolean)
            _Visualizar_Monitor_PreVenta = Value
        End Set
    End Property

    Protected _Solicitar_Numeracion_Manual_PreVenta As Boolean
    Public Property Solicitar_Numeracion_Manual_PreVenta() As Boolean
        Get
            Return (_Solicitar_Numeracion_Manual_PreVenta)
        End Get
        Set(ByVal Value As Boolean)
            _Solicitar_Numeracion_Manual_PreVenta = Value
        End Set
    End Property

    ''' <summary>
    ''' This is one of the few Private fields in this part of the class, so a derived class must use
    ''' Sucursal_Genera_FE to reach it.
    ''' </summary>
    Private _Sucursal_Genera_FE As Boolean
    Public Property Sucursal_Genera_FE() As Boolean
        Get
            Return (_Sucursal_Genera_FE)
        End Get
        Set(ByVal Value As Boolean)
            _Sucursal_Genera_FE = Value
        End Set
    End Property

    ''' <summary>
    ''' The Boletaje_* fields are Protected like their neighbors. Several of their getters wrap the
    ''' read in Try...Catch, but the value read is the stored field, which for this one is 0 in a
    ''' new instance.
    ''' </summary>
    Protected _Boletaje_CantidadXDia As Integer
    Public Property Boletaje_CantidadXDia() As Integer
        Get
            Try
                Return (_Boletaje_CantidadXDia)
            Catch ex As Exception
                Return 1
            End Try

        End Get
        Set(ByVal Value As Integer)
            _Boletaje_CantidadXDia = Value
        End Set
    End Property

    ''' <summary>
    ''' Boletaje_DiasAContar is free text. The field reads as Nothing in a new instance, and nothing
    ''' here splits or checks its format.
    ''' </summary>
    Protected _Boletaje_DiasAContar As String
    Public Property Boletaje_DiasAContar() As String
        Get
            Try
                Return (_Boletaje_DiasAContar)
            Catch ex As Exception
                Return ""
            End Try
        End Get
        Set(ByVal Value As String)
            _Boletaje_DiasAContar = Value
        End Set
    End Property

    ''' <summary>
    ''' Boletaje_Activo starts as False in a new instance, because its field has no initializer.
    ''' </summary>
    Protected _Boletaje_Activo As Boolean
    Public Property Boletaje_Activo() As Boolean
        Get
            Try
                Return (_Boletaje_Activo)
            Catch ex As Exception
                Return True
            End Try

        End Get
        Set(ByVal Value As Boolean)
            _Boletaje_Activo = Value
        End Set
    End Property

    ''' <summary>
    ''' Boletaje_ConteoVeces and Boletaje_Frecuencia are plain Integers with no range check on set.
    ''' </summary>
    Protected _Boletaje_ConteoVeces As Integer
    Public Property Boletaje_ConteoVeces() As Integer
        Get
            Try
                Return (_Boletaje_ConteoVeces)
            Catch ex As Exception
                Return 1
            End Try

        End Get
        Set(ByVal Value As Integer)
            _Boletaje_ConteoVeces = Value
        End Set
    End Property

    ''' <summary>
    ''' Unlike its neighbors, Boletaje_Fecha_Inicio has no Try wrapper. It reads as Date.MinValue
    ''' until assigned.
    ''' </summary>
    Protected _Boletaje_Fecha_Inicio As Date
    Public Property Boletaje_Fecha_Inicio() As Date
        Get
            Return (_Boletaje_Fecha_Inicio)
        End Get
        Set(ByVal Value As Date)
            _Boletaje_Fecha_Inicio = Value
        End Set
    End Property

    ''' <summary>
    ''' Boletaje_Tipo is stored as free text with no fixed set of values enforced.
    ''' </summary>
    Protected _Boletaje_Tipo As String
    Public Property Boletaje_Tipo() As String
        Get
            Try
                Return (_Boletaje_Tipo)
            Catch ex As Exception
                Return ""
            End Try
        End Get
        Set(ByVal Value As String)
            _Boletaje_Tipo = Value
        End Set
    End Property

    Protected _Boletaje_Frecuencia As Integer
    Public Property Boletaje_Frecuencia() As Integer
        Get
            Try
                Return (_Boletaje_Frecuencia)
            Catch ex As Exception
                Return 1
            End Try

        End Get
        Set(ByVal Value As Integer)
            _Boletaje_Frecuencia = Value
        End Set
    End Property


    ''' <summary>
    ''' The Interfaz_Tercero flag does not gate the connection values below; they can be set and
    ''' read while it is False.
    ''' </summary>
    Protected _Interfaz_Tercero As Boolean
    Public Property Interfaz_Tercero() As Boolean
        Get
            Return (_Interfaz_Tercero)
        End Get
        Set(ByVal Value As Boolean)
            _Interfaz_Tercero = Value
        End Set
    End Property

    Protected _Interfaz_Tercero_Servidor As String
    Public Property Interfaz_Tercero_Servidor() As String
        Get
            Return (_Interfaz_Tercero_Servidor)
        End Get
        Set(ByVal Value As String)
            _Interfaz_Tercero_Servidor = Value
        End Set
    End Property

    Protected _Interfaz_Tercero_Base_Datos As String
    Public Property Interfaz_Tercero_Base_Datos() As String
        Get
            Return (_Interfaz_Tercero_Base_Datos)
        End Get
        Set(ByVal Value As String)
            _Interfaz_Tercero_Base_Datos = Value
        End Set
    End Property

    Protected _Interfaz_Tercero_Usuario As String
    Public Property Interfaz_Tercero_Usuario() As String
        Get
            Return (_Interfaz_Tercero_Usuario)
        End Get
        Set(ByVal Value As String)
            _Interfaz_Tercero_Usuario = Value
        End Set
    End Property

    ''' <summary>
    ''' Interfaz_Tercero_Contrasena and Interfaz_Tercero_Contrasena_Encriptada are two separate
    ''' strings. This class neither encrypts nor decrypts, so assigning one leaves the other as it
    ''' was.
    ''' </summary>
    Protected _Interfaz_Tercero_Contrasena As String
    Public Property Interfaz_Tercero_Contrasena() As String
        Get
            Return (_Interfaz_Tercero_Contrasena)
        End Get
        Set(ByVal Value As String)
            _Interfaz_Tercero_Contrasena = Value
        End Set
    End Property

    Protected _Interfaz_Tercero_Contrasena_Encriptada As String
    Public Property Interfaz_Tercero_Contrasena_Encriptada() As String
        Get
            Return (_Interfaz_Tercero_Contrasena_Encriptada)
        End Get
        Set(ByVal Value As String)
            _Interfaz_Tercero_Contrasena_Encriptada = Value
        End Set
    End Property

    ''' <summary>
    ''' Interfaz_Cedi_Tipo is a String code stored unchanged.
    ''' </summary>
    Protected _Interfaz_Cedi_Tipo As String
    Public Property Interfaz_Cedi_Tipo() As String
        Get
            Return (_Interfaz_Cedi_Tipo)
        End Get
        Set(ByVal Value As String)
            _Interfaz_Cedi_Tipo = Value
        End Set
    End Property

    ''' <summary>
    ''' Interfaz_URL is stored as a String without parsing. A malformed value is accepted and would
    ''' fail only where a caller uses it.
    ''' </summary>
    Protected _Interfaz_URL As String
    Public Property Interfaz_URL() As String
        Get
            Return (_Interfaz_URL)
        End Get
        Set(ByVal Value As String)
            _Interfaz_URL = Value
        End Set
    End Property

    ''' <summary>
    ''' The Hora_* values are full Date values, and the class keeps their date part too. Comparisons
    ''' by time of day must use TimeOfDay: 8:00 on one day and 8:00 on another are not equal as
    ''' Dates.
    ''' </summary>
    Protected _Hora_Apertura_Sucursal As Date
    Public Property Hora_Apertura_Sucursal() As Date
        Get
            Return (_Hora_Apertura_Sucursal)
        End Get
        Set(ByVal Value As Date)
            _Hora_Apertura_Sucursal = Value
        End Set
    End Property

    Protected _Hora_Cierre_Sucursal As Date
    Public Property Hora_Cierre_Sucursal() As Date
        Get
            Return (_Hora_Cierre_Sucursal)
        End Get
        Set(ByVal Value As Date)
            _Hora_Cierre_Sucursal = Value
        End Set
    End Property

    ''' <summary>
    ''' Minutos_Aviso_Alerta is an Integer that this class does not apply to the opening or closing
    ''' hours. It accepts 0 and negatives.
    ''' </summary>
    Protected _Minutos_Aviso_Alerta As Integer
    Public Property Minutos_Aviso_Alerta() As Integer
        Get
            Return (_Minutos_Aviso_Alerta)
        End Get
        Set(ByVal Value As Integer)
            _Minutos_Aviso_Alerta = Value
        End Set
    End Property

    Protected _Hora_Entrada_Local As Date
    Public Property Hora_Entrada_Local() As Date
        Get
            Return (_Hora_Entrada_Local)
        End Get
        Set(ByVal Value As Date)
            _Hora_Entrada_Local = Value
        End Set
    End Property

    Protected _Hora_Boletaje As Date
    Public Property Hora_Boletaje() As Date
        Get
            Return (_Hora_Boletaje)
        End Get
        Set(ByVal Value As Date)
            _Hora_Boletaje = Value
        End Set
    End Property

    Protected _Hora_Maxima_Sincronizacion As Date
    Public Property Hora_Maxima_Sincronizacion() As Date
        Get
            Return (_Hora_Maxima_Sincronizacion)
        End Get
        Set(ByVal Value As Date)
            _Hora_Maxima_Sincronizacion = Value
        End Set
    End Property

    Protected _Hora_Maxima_Calculo_Precio As Date
    Public Property Hora_Maxima_Calculo_Precio() As Date
        Get
            Return (_Hora_Maxima_Calculo_Precio)
        End Get
        Set(ByVal Value As Date)
            _Hora_Maxima_Calculo_Precio = Value
        End Set
    End Property

    ''' <summary>
    ''' Aplica_Lotes and Permite_Proforma_Saldos_Negativos have Private fields, so a derived class
    ''' reaches them only through the properties.
    ''' </summary>
    Private _Aplica_Lotes As Boolean
    Public Property Aplica_Lotes() As Boolean
        Get
            Return (_Aplica_Lotes)
        End Get
        Set(ByVal Value As Boolean)
            _Aplica_Lotes = Value
        End Set
    End Property

    Private _Permite_Proforma_Saldos_Negativos As Boolean
    Public Property Permite_Proforma_Saldos_Negativos() As Boolean
        Get
            Return (_Permite_Proforma_Saldos_Negativos)
        End Get
        Set(ByVal Value As Boolean)
            _Permite_Proforma_Saldos_Negativos = Value
        End Set
    End Property


    ''' <summary>
    ''' The ECO_*_RT block and the ECO_*_ED block below mirror each other field for field but are
    ''' stored separately. Changing an RT value leaves its ED twin unchanged.
    ''' </summary>
    Protected _ECO_Activar_Calendario_RT As Boolean
    Public Property ECO_Activar_Calendario_RT() As Boolean
        Get
            Return (_ECO_Activar_Calendario_RT)
        End Get
        Set(ByVal Value As Boolean)
            _ECO_Activar_Calendario_RT = Value
        End Set
    End Property

    ''' <summary>
    ''' ECO_Limite_Ordenes_Intervalo_RT has no bounds. 0 is both its initial value and a storable
    ''' limit.
    ''' </summary>
    Protected _ECO_Limite_Ordenes_Intervalo_RT As Integer
    Public Property ECO_Limite_Ordenes_Intervalo_RT() As Integer
        Get
            Return (_ECO_Limite_Ordenes_Intervalo_RT)
        End Get
        Set(ByVal Value As Integer)
            _ECO_Limite_Ordenes_Intervalo_RT = Value
        End Set
    End Property

    Protected _ECO_Min_Reservar_Tiempo_Intervalo_RT As Integer
    Public Property ECO_Min_Reservar_Tiempo_Intervalo_RT() As Integer
        Get
            Return (_ECO_Min_Reservar_Tiempo_Intervalo_RT)
        End Get
        Set(ByVal Value As Integer)
            _ECO_Min_Reservar_Tiempo_Intervalo_RT = Value
        End Set
    End Property

    Protected _ECO_Cant_Encargados_Servicio_Pickup_RT As Integer
    Public Property ECO_Cant_Encargados_Servicio_Pickup_RT() As Integer
        Get
            Return (_ECO_Cant_Encargados_Servicio_Pickup_RT)
        End Get
        Set(ByVal Value As Integer)
            _ECO_Cant_Encargados_Servicio_Pickup_RT = Value
        End Set
    End Property

    ''' <summary>
    ''' ECO_Dias_Semanas_Atencion_RT is plain text, and no day format is enforced on set.
    ''' </summary>
    Protected _ECO_Dias_Semanas_Atencion_RT As String
    Public Property ECO_Dias_Semanas_Atencion_RT() As String
        Get
            Return (_ECO_Dias_Semanas_Atencion_RT)
        End Get
        Set(ByVal Value As String)
            _ECO_Dias_Semanas_Atencion_RT = Value
        End Set
    End Property

    ''' <summary>
    ''' Unlike the Hora_* Date properties above, the ECO hour fields are Integers. Nothing checks
    ''' that a start value is below its end value, so a start of 18 with an end of 9 is stored as
    ''' given.
    ''' </summary>
    Protected _ECO_Hora_Ini_Semana_RT As Integer
    Public Property ECO_Hora_Ini_Semana_RT() As Integer
        Get
            Return (_ECO_Hora_Ini_Semana_RT)
        End Get
        Set(ByVal Value As Integer)
            _ECO_Hora_Ini_Semana_RT = Value
        End Set
    End Property

    Protected _ECO_Hora_Fin_Semana_RT As Integer
    Public Property ECO_Hora_Fin_Semana_RT() As Integer
        Get
            Return (_ECO_Hora_Fin_Semana_RT)
        End Get
        Set(ByVal Value As Integer)
            _ECO_Hora_Fin_Semana_RT = Value
        End Set
    End Property

    Protected _ECO_Hora_Ini_Sabado_RT As Integer
    Public Property ECO_Hora_Ini_Sabado_RT() As Integer
        Get
            Return (_ECO_Hora_Ini_Sabado_RT)
        End Get
        Set(ByVal Value As Integer)
            _ECO_Hora_Ini_Sabado_RT = Value
        End Set
    End Property

    Protected _ECO_Hora_Fin_Sabado_RT As Integer
    Public Property ECO_Hora_Fin_Sabado_RT() As Integer
        Get
            Return (_ECO_Hora_Fin_Sabado_RT)
        End Get
        Set(ByVal Value As Integer)
            _ECO_Hora_Fin_Sabado_RT = Value
        End Set
    End Property

    Protected _ECO_Hora_Ini_Domingo_RT As Integer
    Public Property ECO_Hora_Ini_Domingo_RT() As Integer
        Get
            Return (_ECO_Hora_Ini_Domingo_RT)
        End Get
        Set(ByVal Value As Integer)
            _ECO_Hora_Ini_Domingo_RT = Value
        End Set
    End Property

    Protected _ECO_Hora_Fin_Domingo_RT As Integer
    Public Property ECO_Hora_Fin_Domingo_RT() As Integer
        Get
            Return (_ECO_Hora_Fin_Domingo_RT)
        End Get
        Set(ByVal Value As Integer)
            _ECO_Hora_Fin_Domingo_RT = Value
        End Set
    End Property

    ''' <summary>
    ''' ECO_Horas_Intervalo_RT has no minimum. 0 is accepted and is also the initial value, which
    ''' matters for any caller that divides a time span by it.
    ''' </summary>
    Protected _ECO_Horas_Intervalo_RT As Integer
    Public Property ECO_Horas_Intervalo_RT() As Integer
        Get
            Return (_ECO_Horas_Intervalo_RT)
        End Get
        Set(ByVal Value As Integer)
            _ECO_Horas_Intervalo_RT = Value
        End Set
    End Property


    ''' <summary>
    ''' ECO_Activar_Calendario_ED does not gate the ED values below; they can be set while it is
    ''' False.
    ''' </summary>
    Protected _ECO_Activar_Calendario_ED As Boolean
    Public Property ECO_Activar_Calendario_ED() As Boolean
        Get
            Return (_ECO_Activar_Calendario_ED)
        End Get
        Set(ByVal Value As Boolean)
            _ECO_Activar_Calendario_ED = Value
        End Set
    End Property

    Protected _ECO_Limite_Ordenes_Intervalo_ED As Integer
    Public Property ECO_Limite_Ordenes_Intervalo_ED() As Integer
        Get
            Return (_ECO_Limite_Ordenes_Intervalo_ED)
        End Get
        Set(ByVal Value As Integer)
            _ECO_Limite_Ordenes_Intervalo_ED = Value
        End Set
    End Property

    ''' <summary>
    ''' ECO_Min_Reservar_Tiempo_Intervalo_ED and ECO_Cant_Encargados_Servicio_Pickup_ED are plain
    ''' Integers with no range check.
    ''' </summary>
    Protected _ECO_Min_Reservar_Tiempo_Intervalo_ED As Integer
    Public Property ECO_Min_Reservar_Tiempo_Intervalo_ED() As Integer
        Get
            Return (_ECO_Min_Reservar_Tiempo_Intervalo_ED)
        End Get
        Set(ByVal Value As Integer)
            _ECO_Min_Reservar_Tiempo_Intervalo_ED = Value
        End Set
    End Property

    Protected _ECO_Cant_Encargados_Servicio_Pickup_ED As Integer
    Public Property ECO_Cant_Encargados_Servicio_Pickup_ED() As Integer
        Get
            Return (_ECO_Cant_Encargados_Servicio_Pickup_ED)
        End Get
        Set(ByVal Value As Integer)
            _ECO_Cant_Encargados_Servicio_Pickup_ED = Value
        End Set
    End Property

    Protected _ECO_Dias_Semanas_Atencion_ED As String
    Public Property ECO_Dias_Semanas_Atencion_ED() As String
        Get
            Return (_ECO_Dias_Semanas_Atencion_ED)
        End Get
        Set(ByVal Value As String)
            _ECO_Dias_Semanas_Atencion_ED = Value
        End Set
    End Property

    ''' <summary>
    ''' The ED hour fields behave like their RT twins: Integers with no ordering check between start
    ''' and end.
    ''' </summary>
    Protected _ECO_Hora_Ini_Semana_ED As Integer
    Public Property ECO_Hora_Ini_Semana_ED() As Integer
        Get
            Return (_ECO_Hora_Ini_Semana_ED)
        End Get
        Set(ByVal Value As Integer)
            _ECO_Hora_Ini_Semana_ED = Value
        End Set
    End Property

    Protected _ECO_Hora_Fin_Semana_ED As Integer
    Public Property ECO_Hora_Fin_Semana_ED() As Integer
        Get
            Return (_ECO_Hora_Fin_Semana_ED)
        End Get
        Set(ByVal Value As Integer)
            _ECO_Hora_Fin_Semana_ED = Value
        End Set
    End Property

    Protected _ECO_Hora_Ini_Sabado_ED As Integer
    Public Property ECO_Hora_Ini_Sabado_ED() As Integer
        Get
            Return (_ECO_Hora_Ini_Sabado_ED)
        End Get
        Set(ByVal Value As Integer)
            _ECO_Hora_Ini_Sabado_ED = Value
        End Set
    End Property

    Protected _ECO_Hora_Fin_Sabado_ED As Integer
    Public Property ECO_Hora_Fin_Sabado_ED() As Integer
        Get
            Return (_ECO_Hora_Fin_Sabado_ED)
        End Get
        Set(ByVal Value As Integer)
            _ECO_Hora_Fin_Sabado_ED = Value
        End Set
    End Property

    Protected _ECO_Hora_Ini_Domingo_ED As Integer
    Public Property ECO_Hora_Ini_Domingo_ED() As Integer
        Get
            Return (_ECO_Hora_Ini_Domingo_ED)
        End Get
        Set(ByVal Value As Integer)
            _ECO_Hora_Ini_Domingo_ED = Value
        End Set
    End Property

    Protected _ECO_Hora_Fin_Domingo_ED As Integer
    Public Property ECO_Hora_Fin_Domingo_ED() As Integer
        Get
            Return (_ECO_Hora_Fin_Domingo_ED)
        End Get
        Set(ByVal Value As Integer)
            _ECO_Hora_Fin_Domingo_ED = Value
        End Set
    End Property

    ''' <summary>
    ''' Like ECO_Horas_Intervalo_RT, this accepts 0, which is also its value in a new instance.
    ''' </summary>
    Protected _ECO_Horas_Intervalo_ED As Integer
    Public Property ECO_Horas_Intervalo_ED() As Integer
        Get
            Return (_ECO_Horas_Intervalo_ED)
        End Get
        Set(ByVal Value As Integer)
            _ECO_Horas_Intervalo_ED = Value
        End Set
    End Property

    ' Part 020: the inventory movement type for layaway transfers.
    Public Property Mov_Inv_Default_Aptado As Integer
End Class
End Namespace
