' Holds one company's settings as an in-memory record: each setting is a backing field exposed
' through a read/write property, and the class does no loading, saving or cross-field checking
' itself. Callers fill an instance by assigning properties and read them back later; the object
' has no other shared state and needs no call order. Settings that are never assigned keep the
' language defaults (0, 0.0, False, Nothing, Date.MinValue), except the five auto-implemented
' properties at the end, which start as empty strings. Some getters wrap a plain field read in
' Try/Catch, but they return the stored value, so an unset instance gives the field default rather
' than the Catch value. Two day counts are stored as strings but exposed as Integer, so they are
' converted on every get and set.
Imports WELVAVEX.AccesoDatos

Namespace WELVAVEX.AccesoTablas
    ''' <summary>
    ''' Es la tabla que guarda todas configuraciones del sistema que son por empresa.
    ''' </summary>
    Public Class TRegParamEmpresa

#Region " Declaración de Variables "

        ''' <summary>
        ''' Backing field for Emp_id; the property name differs from the field name, so search for
        ''' Emp_id when tracing who sets it. An instance that is never assigned reports company 0.
        ''' </summary>
        Protected _Empresa As Integer
        'Parametros Generales
        Protected _Emp_Nombre As String
        'Parametros de Costos
        Protected _ABC_Sucursal As Boolean
        'Parametros ABC mas avanzado.
        Protected _Porcentaje_A As Double
        ''' <summary>
        ''' Like _Porcentaje_A, this starts at 0.0 on a new instance; nothing in the class ties A, B
        ''' and C together, so their sum or order is whatever callers assign.
        ''' </summary>
        Protected _Porcentaje_B As Double
        ''' <summary>
        ''' Starts at 0.0 like the other two percentages, even though the Porcentaje_C getter names
        ''' 100 in its Catch branch; only an explicit assignment makes it 100.
        ''' </summary>
        Protected _Porcentaje_C As Double
        ''' <summary>
        ''' Month count kept as a plain Integer with no range check; 0 until assigned.
        ''' </summary>
        Protected _ABC_Meses As Integer
        ''' <summary>
        ''' Integer code with no enum behind it, so any Integer is accepted and its meaning lives in
        ''' the code that reads it.
        ''' </summary>
        Protected _ABC_Tipo As Integer
        ''' <summary>
        ''' Read and written only through ABC_Padre_Hereda_Hijo; False until assigned.
        ''' </summary>
        Protected _ABC_Padre_Hereda_Hijo As Boolean
        ''' <summary>
        ''' Exposed through ABC_Calcular_Hijo (singular) rather than a property with the field's own
        ''' name.
        ''' </summary>
        Protected _ABC_Calcular_Hijos As Boolean
        ''' <summary>
        ''' Typed as the TipoCosteo enum; until assigned it holds that enum's zero value, whether or
        ''' not TipoCosteo declares a member equal to 0.
        ''' </summary>
        Protected _Tipo_Costeo As TipoCosteo
        ''' <summary>
        ''' Returned by a Try/Catch getter; the field read itself yields False on a new instance.
        ''' </summary>
        Protected _Codigo_Interno As Boolean
        ''' <summary>
        ''' Paired with _Precios_X_Sucursal below; the two flags are independent here, and no code
        ''' forces one when the other is set.
        ''' </summary>
        Protected _Costo_X_Sucursal As Boolean
        ''' <summary>
        ''' Independent of _Costo_X_Sucursal and of the Tipo_Precio_Sucursal flag; each is stored
        ''' and returned on its own.
        ''' </summary>
        Protected _Precios_X_Sucursal As Boolean
        ''' <summary>
        ''' Starts at 0, although the Dias_PVD getter names 1 in its Catch; a caller dividing by
        ''' this day count must handle the unset 0.
        ''' </summary>
        Protected _Dias_PVD As Integer
        ''' <summary>
        ''' False until assigned; read through a Try/Catch getter that returns the field unchanged.
        ''' </summary>
        Protected _Recalcular_PVD As Boolean
        ''' <summary>
        ''' Stored as given; the class itself never blocks or allows anything based on it.
        ''' </summary>
        Protected _VentaBajoCosto As Boolean
        ''' <summary>
        ''' A limit of 0 is what an unset instance reports, so readers cannot tell "no limit
        ''' configured" from a limit of zero using this field alone.
        ''' </summary>
        Protected _CantidadMaximaXLinea As Integer
        ''' <summary>
        ''' Double limit paired with _CantidadMaximaXLinea; same unset value of 0.0 and no range
        ''' check.
        ''' </summary>
        Protected _MontoMaximoXLinea As Double
        'Parametros para que la bonificacion afecte el costo
        Protected _Bonificacion_Afecta_Costo As Boolean
        ''' <summary>
        ''' Boolean read through a Try/Catch getter; False on a new instance.
        ''' </summary>
        Protected _Tiene_Express As Boolean
        ''' <summary>
        ''' Whole-number percentage: an Integer cannot hold a value such as 12.5, and no bound to
        ''' 0..100 is enforced.
        ''' </summary>
        Protected _Porcentaje_Completar_Empaque As Integer
        ''' <summary>
        ''' Integer movement identifier; 0 until assigned, and the setter accepts any value,
        ''' including negatives.
        ''' </summary>
        Protected _Movimiento_Entrada As Integer
        ''' <summary>
        ''' Counterpart of _Movimiento_Entrada with the same Integer storage and the same unset
        ''' value of 0.
        ''' </summary>
        Protected _Movimiento_Salida As Integer
        ''' <summary>
        ''' Kept as a String, not a number or time, so its format is whatever the caller writes;
        ''' Nothing until assigned.
        ''' </summary>
        Protected _Corte_Picking_List As String
        ''' <summary>
        ''' Each numbered footer has its own field instead of an array, so Ticket1 to Ticket5 are
        ''' reached only by their own properties; an unset one reads Nothing, not an empty string.
        ''' </summary>
        Protected _Ticket1_Pie As String
        Protected _Ticket2_Pie As String
        Protected _Ticket3_Pie As String
        Protected _Ticket4_Pie As String
        Protected _Ticket5_Pie As String
        ''' <summary>
        ''' Gift footer text; same Nothing-until-set behaviour as the numbered footers.
        ''' </summary>
        Protected _TicketRegalo_Pie As String
        ''' <summary>
        ''' Receipt footer text; its copy count is kept separately in _TicketRecibo_Copias further
        ''' down.
        ''' </summary>
        Protected _TicketRecibo_Pie As String
        ''' <summary>
        ''' Copy counts are plain Integers; 0 on a new instance, and negative values are stored as
        ''' given.
        ''' </summary>
        Protected _Ticket1_Copias As Integer
        Protected _Ticket2_Copias As Integer
        Protected _Ticket3_Copias As Integer
        Protected _Ticket4_Copias As Integer
        Protected _Ticket5_Copias As Integer
        ''' <summary>
        ''' Copy count with the same Integer storage and 0 default as the ticket copy fields.
        ''' </summary>
        Protected _Retiro_Copias As Integer
        'Parametros para el PVD
        Protected _Dias_Inicio_PVD As Integer
        ''' <summary>
        ''' Integer term with no unit or bound enforced in the class; 0 until assigned.
        ''' </summary>
        Protected _Plazo_Proforma As Integer
        ''' <summary>
        ''' Three numbered day counts kept separately from _Dias_PVD and _Dias_Inicio_PVD; the class
        ''' does not relate any of them to each other.
        ''' </summary>
        Protected _Dias_PVD_1 As Integer
        Protected _Dias_PVD_2 As Integer
        Protected _Dias_PVD_3 As Integer
        ''' <summary>
        ''' Integer currency identifier; nothing checks that it differs from _Moneda_Dolar, so both
        ''' can hold the same id.
        ''' </summary>
        Protected _Moneda_Local As Integer
        ''' <summary>
        ''' Second currency identifier, 0 until assigned, exposed unchanged through Moneda_Dolar.
        ''' </summary>
        Protected _Moneda_Dolar As Integer
        ''' <summary>
        ''' Double with no scale fixed by the class: 15 and 0.15 are both stored as given, so
        ''' readers must agree with writers on the scale.
        ''' </summary>
        Protected _Porc_Margen_Gasto As Double
        ''' <summary>
        ''' Line count as an Integer; 0 on a new instance, which any code that splits documents by
        ''' this count has to treat specially.
        ''' </summary>
        Protected _Cant_Lineas_Fact As Integer
        ''' <summary>
        ''' Integer movement type for distribution, stored as given.
        ''' </summary>
        Protected _Tipo_Mov_Distribucion As Integer
        ''' <summary>
        ''' Exposed through Tiempo_Alistar_Despacho; the property and field names share no words, so
        ''' search by the property when tracing use.
        ''' </summary>
        Protected _Desp_Status_Tiempo As Integer
        ''' <summary>
        ''' Flag stored and returned unchanged; False until assigned.
        ''' </summary>
        Protected _DescuentoMaximo_Venta As Boolean
        ''' <summary>
        ''' Boolean; the class applies no behaviour from it.
        ''' </summary>
        Protected _CargarPedidoCompleto As Boolean
        ''' <summary>
        ''' Boolean; False on a new instance.
        ''' </summary>
        Protected _GuardarSeriePV As Boolean
        ''' <summary>
        ''' Boolean; False on a new instance.
        ''' </summary>
        Protected _CargarGarantiasVencidas As Boolean

        'Mostrar descuento proformas prefacturas
        Protected _MostrarDescuentoProformaPrefac As Boolean

        'Mejora CEDI 
        Protected _Sucursal_Principal As Integer
        'Mejora Recibo 
        Protected _TicketRecibo_Copias As Integer
        'Mejora Anulacion Apartado 
        Protected _Ticket_Anulacion_Apartado_Pie As String
        ''' <summary>
        ''' Copy count for the same ticket whose footer text is in _Ticket_Anulacion_Apartado_Pie.
        ''' </summary>
        Protected _Ticket_Anulacion_Apartado_Copias As Integer
        'Corte de facturacion
        Protected _CEDI_Corte_Fact As Boolean
        'Codigo de Barra
        Protected _Interface_Moneda_Extranjera As Boolean
        ''' <summary>
        ''' Kept as a String, so any leading zeros in the code are preserved, which an Integer field
        ''' would drop.
        ''' </summary>
        Protected _GS1_Codigo_Pais As String
        ''' <summary>
        ''' String like the country code above it, preserving leading zeros; Nothing until assigned.
        ''' </summary>
        Protected _GS1_Codigo_Empresa As String
        'Parametrizar codigo de barra
        Protected _Tipo_Codigo_Barra_Default As String
        ''' <summary>
        ''' Stored separately from _Validacion_Codigo_Barra_Obligada; the class does not make one
        ''' depend on the other.
        ''' </summary>
        Protected _Usa_Validacion_Codigo_Barra As Boolean
        ''' <summary>
        ''' Can be True while _Usa_Validacion_Codigo_Barra is False, since no code here links them.
        ''' </summary>
        Protected _Validacion_Codigo_Barra_Obligada As Boolean
        ''' <summary>Gasto Usado para la generacion de vales de Ajustes de inventario de menudes </summary>
        Protected _Gasto_Entrada As Integer
        ''' <summary>
        ''' Exit counterpart of _Gasto_Entrada, also an Integer that is 0 until assigned.
        ''' </summary>
        Protected _Gasto_Salida As Integer
        'Parametrizar Faltantes y Sobrantes de Caja
        Protected _Se_Cobran_Faltantes_Caja As Boolean
        ''' <summary>
        ''' Double amount paired with _Se_Cobran_Faltantes_Caja; the two are stored independently.
        ''' </summary>
        Protected _Monto_Maximo_Tolerado_Faltante_Caja As Double

        'Parametrizar la Compra en el CEDI
        Protected _Verifica_Existencia_CEDI_Web As Boolean
        ''' <summary>
        ''' One of three independent CEDI check flags; all three start as False.
        ''' </summary>
        Protected _Verifica_Existencia_CEDI_Pedido As Boolean
        ''' <summary>
        ''' Boolean stored as given, with no link to the two existence checks above.
        ''' </summary>
        Protected _Verifica_Maximo_CEDI_Pedido As Boolean

        'Parametrizar codigo del proveedor en el precio
        Protected _Forma_Precio_Ult_Costo As Boolean

        'Parametrizar punto de venta para mostrar ubicaciones
        Protected _MostrarUbicaciones As Boolean
        ''' <summary>
        ''' Independent of _MostrarUbicaciones; each flag has its own property.
        ''' </summary>
        Protected _MostrarExistencias As Boolean
        ''' <summary>
        ''' Day limit as an Integer; 0 until assigned.
        ''' </summary>
        Protected _Dias_Maximo_NC_Forma_Pago As Integer

        ''' <summary>
        ''' Free String setting rather than an enum, so the set of accepted values is defined only
        ''' by the code that reads it.
        ''' </summary>
        Protected _Manejo_Costo_Devoluciones As String

        ''' <summary>
        ''' Held as a String, while the other movement settings (_Movimiento_Entrada,
        ''' _Movimiento_Salida, _Movimiento_Traslado_Exceso) are Integers.
        ''' </summary>
        Protected _Vale_Movimiento_Traslado As String

        'Parametrizar Recepcion de los vales de transferencias de inventario
        Protected _Recepcion_Vale_Diferente_Sucural As Boolean

        'Parametrizar los reportes que se estan utilizando para la facturacion del cedi
        Protected _RptSistemaFactCedi As String

        ''' <summary>Almacena la cuenta de mayor contra la que se registran los ajustes de inventario de facturacion de menudes</summary>
        Protected _Ajuste_Menudeo_Salida As String
        ''' <summary>
        ''' Entry counterpart of _Ajuste_Menudeo_Salida; an account held as a String, Nothing until
        ''' assigned.
        ''' </summary>
        Protected _Ajuste_Menudeo_Entrada As String

        'Comprometer existencia de articulos expres en los pedidos de preventa
        Protected _Comprometer_Existencia_Express_Preventa As Boolean

        'indica si la empresa esta parametizada 
        Protected _Parametrizado As Boolean

        'Variables para la configuracion del sistema
        Protected _Recibo_CXC_Copias As Integer
        ''' <summary>Indica si el factor de venta es requerido por empresa</summary>
        Protected _Factor_Venta_Requerido As Boolean

        ''' <summary>Indica si el sistema requiere que los numeros de facturas sean diferentes por cada proveedor</summary>
        Protected _ValidaFacturasDuplicadasProveedor As Boolean
        'Aplicar recibos sin aplicar facturas
        Protected _Aplicar_Recibos_Sin_Asociar_Facturas As Boolean
        ''' <summary>
        ''' Boolean despite the word Tipo in its name; it does not hold a price type code.
        ''' </summary>
        Protected _Tipo_Precio_Sucursal As Boolean

        ''' <summary>
        ''' Path or address held as a String and used together with the FTP flag and credentials
        ''' below only by outside code.
        ''' </summary>
        Protected _Actualizador_Ruta As String
        ''' <summary>
        ''' Boolean selecting between access modes for the path above; the class does not use it
        ''' itself.
        ''' </summary>
        Protected _Actualizador_UtilizaFTP As Boolean
        Protected _Actualizador_Usuario As String
        Protected _Actualizador_Password As String

        ''' <summary>Cantidad de dias que se mostrará en la web las ordenes de compras generadas desde la hh</summary>
        Protected _Dias_Mostrar_Web_HH_Orden As String

        ''' <summary>Cantidad de dias que se mostrará en la web las boletas generadas desde la hh</summary>
        Protected _Dias_Mostrar_Web_HH_Boleta As String

        ''' <summary> Auditar Compra Dirigida   </summary>
        Protected _Compra_Dirigida_Auditar As Boolean
        ''' <summary> Crear orden de compra automatico cuando se ejecute la compra dirigida (sobre todo los proveedores externos) </summary>
        Protected _Compra_Dirigida_Crea_Orden_Local As Boolean
        ''' <summary> Aplicar una orden local modifica la compra dirigida de la que viene </summary>
        Protected _Maestro_Compra_Dirigida As Boolean

        ''' <summary> Valida antes de grabar las facturas que los totales del documento con el galonaje </summary>
        Private _Validar_Totales_Factura_Proveedor As Boolean

        ''' <summary> Estado de las prefacturas antes de facturarse </summary>
        Protected _Estado_Prefactura_Movil As String
        ''' <summary> Tipo de Asiento por Partida (0-Por documento y 1-Por Centro de Costo) </summary>
        Private _Tipo_Asiento As Integer
        ''' <summary> Numero de Resolucion de Sistema Computarizado </summary>
        Protected _Num_Resolucion_Sistema As String
        ''' <summary> Fecha de Aprobacion de la Resolucion de Sistema Computarizado </summary>
        Protected _Fecha_Resolucion_Sistema As Date
        ''' <summary> Porcentaje de Alerta para Punto de Venta </summary>
        Protected _Porc_Alerta_PV As Integer
        ''' <summary> Porcentaje de Alerta para Reportes </summary>
        Protected _Porc_Alerta_Rep As Integer
        ''' <summary>
        ''' Flag kept separately from _Imprimir_NombreCortoProforma; each is set on its own.
        ''' </summary>
        Protected _Imprimir_NombreCorto As Boolean
        ''' <summary>
        ''' Independent of _Imprimir_NombreCorto; no code copies one into the other.
        ''' </summary>
        Protected _Imprimir_NombreCortoProforma As Boolean

        'nits en punto de venta
        ''' <summary> Monto que se utiliza como maximo en facturas sin nit en punto de venta </summary>
        Protected _MontoMAX_ImprimeNIT As Double
        ''' <summary> Indica si se imprime el nit en las facturas de consumidor final en punto de venta </summary>
        Protected _ImprimirNIT_POS As Boolean
        ''' <summary> Indica si se imprime el dui en las facturas </summary>
        Protected _ImprimirDUI_POS As Boolean
        ''' <summary> Indica si se imprime el comprobante de retencion en Tran Diario Catalogo </summary>
        Protected _ImprimirComprobante_TranDia As Boolean
        ''' <summary> Indica si se imprime el numero de la Resolucion del Sistema Computarizado </summary>
        Protected _Imprimir_Resolucion_Sistema As Boolean
        ''' <summary> Indica si se imprime el serie y resolucion de la caja </summary>
        Protected _Imprimir_Serie_Resolucion_Caja As Boolean
        ''' <summary> Indica si se imprime el IVA D/L en facturas </summary>
        Protected _Imprimir_IVA_DL As Boolean
        ''' <summary> Indica si se imprime el número de registro de Contribuyente en facturas </summary>
        Protected _Imprimir_Numero_Registro As Boolean
        ''' <summary> Indica si se imprime el giro del negocio en facturas </summary>
        Protected _Imprimir_Giro As Boolean
        ''' <summary> Indica si se imprime el encabezado de la Resolucion de Caja en las facturas </summary>
        Protected _Imprimir_Resolucion_Caja_Encabezado As Boolean

        ''' <summary> Dias para diferenciar si un documento es fisico o electronico en Journal  (Aplica para facturas y devoluciones de venta) </summary>
        Protected _Dias_Journal_Elec As Double

        ''' <summary> Cantidad de Meses Maximo atras para Devoluciones de Venta </summary>
        Protected _Cantidad_Meses_Devolucion As Integer

        ''' <summary> Indica si el PVD de los cedis se muestra por la sucursal del desea ver </summary>
        Protected _Cedi_PVD_Base_Sucursal As Boolean
        ''' <summary> Indica el formato del pais a mostrar </summary>
        Protected _Formato_Pais As Integer

        ''' <summary> Indica el movimiento que se utiliza cuando el total del traslado excede la cantidad maxima definida por el CEDI </summary>
        Protected _Movimiento_Traslado_Exceso As Integer

        ''' <summary> Indica los parametros del servidor de factura electronica </summary>
        Private _Url_Servicios_FE As String
        ''' <summary>
        ''' Private, like the other service fields; read and written only through
        ''' Usuario_Servicio_FE.
        ''' </summary>
        Private _Usuario_Servicio_FE As String
        ''' <summary>
        ''' Private, exposed as Password_Servicios_FE, which shares this field's plural spelling.
        ''' </summary>
        Private _Password_Servicios_FE As String
        ''' <summary>
        ''' Private flag; independent of whether the service URL and credentials are filled.
        ''' </summary>
        Private _Utiliza_Factura_Electronica As Boolean

        ''' <summary>[Inventarios] Direccionamiento del sistema de interfaz CEDI</summary>
        Private _InterfazCedi_Direccion As String
        ''' <summary>[Inventarios] Usuario para el acceso al sistema de interfaz CEDI </summary>
        Private _InterfazCedi_Usuario As String
        ''' <summary>[Inventarios] Contraseña para el acceso al sistema de interfaz CEDI</summary>
        Private _InterfazCedi_Password As String
        ''' <summary>[Inventarios] Obliga la definicion del Proxy para el acceso al sitio de interfaz CEDI </summary>
        Private _InterfazCedi_UsaProxy As Boolean
        ''' <summary>[Inventarios] Nombre del servidor de Proxy para el acceso al sitio de interfaz CEDI </summary>
        Private _InterfazCedi_NombreProxy As String
        ''' <summary>[Inventarios] Dominio del servidor de Proxy para el acceso al sitio de interfaz CEDI </summary>
        Private _InterfazCedi_Dominio As String
        ''' <summary>[Inventarios] Usuario del servidor de Proxy para el acceso al sitio de interfaz CEDI </summary>
        Private _InterfazCedi_UsuarioProxy As String
        ''' <summary>[Inventarios] Contraseña del servidor de Proxy para el acceso al sitio de interfaz CEDI </summary>
        Private _InterfazCedi_PasswordProxy As String

        ''' <summary> Cantidad de facturas que se emiten en el dia </summary>
        Protected _Boletaje_CantidadXDia As Integer
        ''' <summary> Numeros de dias que se cuentan por cada boletaje</summary>
        Protected _Boletaje_DiasAContar As String
        ''' <summary> Indica si la empresa tiene el parametro activo para utilizar el boletaje </summary>
        Protected _Boletaje_Activo As Boolean
        ''' <summary> Cantidad de veces que se va a utilizar la misma serie para facturar </summary>
        Protected _Boletaje_ConteoVeces As Integer
        ''' <summary> Fecha en la que inicialmente se cambio a facturacion de boletaje </summary>
        Protected _Boletaje_Fecha_Inicio As Date
        ''' <summary> Dias, semanas, meses, anios </summary>
        Protected _Boletaje_Tipo As String
        ''' <summary> Frecuencia segun el tipo de boletaje </summary>
        Protected _Boletaje_Frecuencia As Integer

        ''' <summary> Indica si se usarán los datos como IVA turista … IVA Combustibles, para la facturación de los prefacturas </summary>
        Private _Permite_Multiples_Impuestos As Boolean

        ''' <summary>Indica si desde facturación se genera automáticamente una NC de faltantes</summary>
        Private _Genera_NC_Facturacion As Boolean

        ''' <summary> Tolerancia para el redondeo a nivel de empresa </summary>
        Protected _ToleranciaRedondeo As Double

        ''' <summary> Indica si en las notas de credito se actualiza el costo del articulo cuando se han sustituido dos articulos, uno por otro</summary>
        Private _Ajuste_Costo_Nota_Credito As Integer

        ''' <summary> Url que será utilizado para realizar la consulta de articulo desde la web de consultas. </summary>
        Private _Url_Consulta_Articulo As String

        'Parametrizar el envio de comandos a la impresora fiscal
        ''' <summary> Numero de reintentos para enviar un comando a la impresora fiscal </summary>
        Protected _ImpresoraFiscal_Num_Reintentos As Integer
        ''' <summary> Intervalo entre cada reintento cuando se llama a la impresora fiscal </summary>
        Protected _ImpresoraFiscal_Intervalo_Reintentos As Integer
        ''' <summary> Máximo tiempo de espera para cada respuesta de impresora fiscal </summary>
        Protected _ImpresoraFiscal_Maximo_Tiempo_Espera As Integer

        ''' <summary> Nota que se envia a la impresora fiscal cuando se factura </summary>
        Protected _ImpresoraFiscal_Notas_Encabezado1 As String
        ''' <summary>
        ''' Second header note; each note line is a separate String field rather than a list.
        ''' </summary>
        Protected _ImpresoraFiscal_Notas_Encabezado2 As String
        ''' <summary>
        ''' Footer note lines follow the same one-field-per-line pattern as the header notes.
        ''' </summary>
        Protected _ImpresoraFiscal_Notas_Pie1 As String
        Protected _ImpresoraFiscal_Notas_Pie2 As String

#End Region

        ''' <summary>
        ''' Integer code with no enum; a new instance reports 0.
        ''' </summary>
        Public Property Formato_Pais() As Integer
            Get
                Return _Formato_Pais
            End Get
            Set(ByVal Value As Integer)
                _Formato_Pais = Value
            End Set
        End Property
        ''' <summary>
        ''' Reads and writes _Empresa; it is the company identifier for the whole record.
        ''' </summary>
        Public Property Emp_id() As Integer
            Get
                Return _Empresa
            End Get
            Set(ByVal Value As Integer)
                _Empresa = Value
            End Set
        End Property
        ''' <summary>
        ''' Plain String pass-through; Nothing until assigned.
        ''' </summary>
        Public Property Emp_Nombre() As String
            Get
                Return _Emp_Nombre
            End Get
            Set(ByVal Value As String)
                _Emp_Nombre = Value
            End Set
        End Property

        ''' <summary>
        ''' Plain Boolean pass-through to _ABC_Sucursal.
        ''' </summary>
        Public Property ABC_Sucursal() As Boolean
            Get
                Return _ABC_Sucursal
            End Get
            Set(ByVal Value As Boolean)
                _ABC_Sucursal = Value
            End Set
        End Property
        ''' <summary>
        ''' Pass-through to _ABC_Padre_Hereda_Hijo; False until set.
        ''' </summary>
        Public Property ABC_Padre_Hereda_Hijo() As Boolean
            Get
                Return _ABC_Padre_Hereda_Hijo
            End Get
            Set(ByVal value As Boolean)
                _ABC_Padre_Hereda_Hijo = value
            End Set
        End Property

        ''' <summary>
        ''' Singular name over the plural field _ABC_Calcular_Hijos.
        ''' </summary>
        Public Property ABC_Calcular_Hijo() As Boolean
            Get
                Return _ABC_Calcular_Hijos
            End Get
            Set(ByVal Value As Boolean)
                _ABC_Calcular_Hijos = Value
            End Set
        End Property

        ''' <summary>
        ''' Setter stores the value unchecked; the getter's Try/Catch does not alter a stored value.
        ''' </summary>
        Public Property Porcentaje_A() As Double
            Get
                ' Reading a Double field does not throw, so this returns _Porcentaje_A as stored,
                ' 0.0 for a new instance; the 0 in the Catch is never what an unset object yields.
                Try
                    Return _Porcentaje_A
                Catch ex As Exception
                    Return 0
                End Try
            End Get
            Set(ByVal Value As Double)
                _Porcentaje_A = Value
            End Set
        End Property
        ''' <summary>
        ''' Same pattern as Porcentaje_A: stored unchecked, read back unchanged.
        ''' </summary>
        Public Property Porcentaje_B() As Double
            Get
                Try
                    Return _Porcentaje_B
                Catch ex As Exception
                    Return 0
                End Try
            End Get
            Set(ByVal Value As Double)
                _Porcentaje_B = Value
            End Set
        End Property
        Public Property Porcentaje_C() As Double
            Get
                ' For an unset instance this returns 0.0 from the field, not the 100 in the Catch;
                ' C reads 100 only after it is assigned.
                Try
                    Return _Porcentaje_C
                Catch ex As Exception
                    Return 100
                End Try
            End Get
            Set(ByVal Value As Double)
                _Porcentaje_C = Value
            End Set
        End Property
        ''' <summary>
        ''' Integer month count with a Try/Catch getter that returns the field unchanged.
        ''' </summary>
        Public Property ABC_Meses() As Integer
            Get
                Try
                    Return _ABC_Meses
                Catch ex As Exception
                    Return 0
                End Try
            End Get
            Set(ByVal Value As Integer)
                _ABC_Meses = Value
            End Set
        End Property
        ''' <summary>
        ''' Plain pass-through with no Try/Catch and no range check.
        ''' </summary>
        Public Property ABC_Tipo() As Integer
            Get
                Return _ABC_Tipo
            End Get
            Set(ByVal Value As Integer)
                _ABC_Tipo = Value
            End Set
        End Property
        ''' <summary>
        ''' Assigning an Integer cast to TipoCosteo that matches no member is accepted and stored as
        ''' is.
        ''' </summary>
        Public Property Tipo_Costeo() As TipoCosteo
            Get
                Return _Tipo_Costeo
            End Get
            Set(ByVal Value As TipoCosteo)
                _Tipo_Costeo = Value
            End Set
        End Property
        Public Property Codigo_Interno() As Boolean
            Get
                ' Returns the stored flag; the Catch value of False matches the field default
                ' anyway.
                Try
                    Return _Codigo_Interno
                Catch ex As Exception
                    Return False

                End Try
            End Get
            Set(ByVal Value As Boolean)
                _Codigo_Interno = Value
            End Set
        End Property
        'Parametriza que el costo cambie por sucursal
        Public Property Costo_X_Sucursal() As Boolean
            Get
                Try
                    Return _Costo_X_Sucursal
                Catch ex As Exception
                    Return False
                End Try
            End Get
            Set(ByVal Value As Boolean)
                _Costo_X_Sucursal = Value
            End Set
        End Property
        ''' <summary>
        ''' Same Try/Catch pass-through as Costo_X_Sucursal.
        ''' </summary>
        Public Property Precios_X_Sucursal() As Boolean
            Get
                Try
                    Return _Precios_X_Sucursal
                Catch ex As Exception
                    Return False
                End Try
            End Get
            Set(ByVal Value As Boolean)
                _Precios_X_Sucursal = Value
            End Set
        End Property
        Public Property Dias_PVD() As Integer
            Get
                ' Returns _Dias_PVD as stored, so an unset instance yields 0, not the 1 named in
                ' the Catch; code dividing by it must allow for 0.
                Try
                    Return _Dias_PVD
                Catch ex As Exception
                    Return 1
                End Try
            End Get
            Set(ByVal Value As Integer)
                _Dias_PVD = Value
            End Set
        End Property
        ''' <summary>
        ''' Try/Catch getter over a Boolean field; False until assigned.
        ''' </summary>
        Public Property Recalcular_PVD() As Boolean
            Get
                Try
                    Return _Recalcular_PVD
                Catch ex As Exception
                    Return False
                End Try
            End Get
            Set(ByVal Value As Boolean)
                _Recalcular_PVD = Value
            End Set
        End Property
        ''' <summary>
        ''' Returns the stored flag unchanged.
        ''' </summary>
        Public Property VentaBajoCosto() As Boolean
            Get
                Try
                    Return _VentaBajoCosto
                Catch ex As Exception
                    Return False
                End Try
            End Get
            Set(ByVal Value As Boolean)
                _VentaBajoCosto = Value
            End Set
        End Property
        ''' <summary>
        ''' Limit stored as given; a new instance returns 0.
        ''' </summary>
        Public Property CantidadMaximaXLinea() As Integer
            Get
                Try
                    Return _CantidadMaximaXLinea
                Catch ex As Exception
                    Return 0
                End Try
            End Get
            Set(ByVal Value As Integer)
                _CantidadMaximaXLinea = Value
            End Set
        End Property
        ''' <summary>
        ''' Double limit, 0.0 on a new instance.
        ''' </summary>
        Public Property MontoMaximoXLinea() As Double
            Get
                Try
                    Return _MontoMaximoXLinea
                Catch ex As Exception
                    Return 0
                End Try
            End Get
            Set(ByVal Value As Double)
                _MontoMaximoXLinea = Value
            End Set
        End Property

        ''' <summary>
        ''' Boolean pass-through behind a Try/Catch getter.
        ''' </summary>
        Public Property Bonificacion_Afecta_Costo() As Boolean
            Get
                Try
                    Return _Bonificacion_Afecta_Costo
                Catch ex As Exception
                    Return False
                End Try
            End Get
            Set(ByVal Value As Boolean)
                _Bonificacion_Afecta_Costo = Value
            End Set
        End Property
        ''' <summary>
        ''' Boolean pass-through behind a Try/Catch getter.
        ''' </summary>
        Public Property Tiene_Express() As Boolean
            Get
                Try
                    Return _Tiene_Express
                Catch ex As Exception
                    Return False
                End Try
            End Get
            Set(ByVal Value As Boolean)
                _Tiene_Express = Value
            End Set
        End Property
        ''' <summary>
        ''' Whole percentages only; values outside 0..100 are stored without complaint.
        ''' </summary>
        Public Property Porcentaje_Completar_Empaque() As Integer
            Get
                Return _Porcentaje_Completar_Empaque
            End Get
            Set(ByVal Value As Integer)
                _Porcentaje_Completar_Empaque = Value
            End Set
        End Property
        ''' <summary>
        ''' Integer pass-through to _Movimiento_Entrada.
        ''' </summary>
        Public Property Movimiento_Entrada() As Integer
            Get
                Return _Movimiento_Entrada
            End Get
            Set(ByVal Value As Integer)
                _Movimiento_Entrada = Value
            End Set
        End Property
        ''' <summary>
        ''' Integer pass-through to _Movimiento_Salida.
        ''' </summary>
        Public Property Movimiento_Salida() As Integer
            Get
                Return _Movimiento_Salida
            End Get
            Set(ByVal Value As Integer)
                _Movimiento_Salida = Value
            End Set
        End Property
        ''' <summary>
        ''' String pass-through; Nothing until assigned.
        ''' </summary>
        Public Property Corte_Picking_List() As String
            Get
                Return _Corte_Picking_List
            End Get
            Set(ByVal value As String)
                _Corte_Picking_List = value
            End Set
        End Property
        ''' <summary>
        ''' Each of the five footers has its own property; adding another means another field and
        ''' property pair rather than a new index.
        ''' </summary>
        Public Property Ticket1_Pie() As String
            Get
                Return _Ticket1_Pie
            End Get
            Set(ByVal Value As String)
                _Ticket1_Pie = Value
            End Set

        End Property
        Public Property Ticket2_Pie() As String
            Get
                Return _Ticket2_Pie
            End Get
            Set(ByVal Value As String)
                _Ticket2_Pie = Value
            End Set
        End Property
        Public Property Ticket3_Pie() As String
            Get
                Return _Ticket3_Pie
            End Get
            Set(ByVal Value As String)
                _Ticket3_Pie = Value
            End Set
        End Property
        Public Property Ticket4_Pie() As String
            Get
                Return _Ticket4_Pie
            End Get
            Set(ByVal Value As String)
                _Ticket4_Pie = Value
            End Set
        End Property
        Public Property Ticket5_Pie() As String
            Get
                Return _Ticket5_Pie
            End Get
            Set(ByVal Value As String)
                _Ticket5_Pie = Value
            End Set
        End Property

        ''' <summary>
        ''' Copy counts are stored as given, so 0 and negatives reach callers unchanged.
        ''' </summary>
        Public Property Ticket1_Copias() As Integer
            Get
                Return _Ticket1_Copias
            End Get
            Set(ByVal value As Integer)
                _Ticket1_Copias = value
            End Set
        End Property

        Public Property Ticket2_Copias() As Integer
            Get
                Return _Ticket2_Copias
            End Get
            Set(ByVal value As Integer)
                _Ticket2_Copias = value
            End Set
        End Property

        Public Property Ticket3_Copias() As Integer
            Get
                Return _Ticket3_Copias
            End Get
            Set(ByVal value As Integer)
                _Ticket3_Copias = value
            End Set
        End Property

        Public Property Ticket4_Copias() As Integer
            Get
                Return _Ticket4_Copias
            End Get
            Set(ByVal value As Integer)
                _Ticket4_Copias = value
            End Set
        End Property

        Public Property Ticket5_Copias() As Integer
            Get
                Return _Ticket5_Copias
            End Get
            Set(ByVal value As Integer)
                _Ticket5_Copias = value
            End Set
        End Property

        ''' <summary>
        ''' Integer copy count; 0 until assigned.
        ''' </summary>
        Public Property Retiro_Copias() As Integer
            Get
                Return _Retiro_Copias
            End Get
            Set(ByVal value As Integer)
                _Retiro_Copias = value
            End Set
        End Property
        ''' <summary>
        ''' String footer; returns Nothing until set.
        ''' </summary>
        Public Property TicketRegalo_Pie() As String
            Get
                Return _TicketRegalo_Pie
            End Get
            Set(ByVal Value As String)
                _TicketRegalo_Pie = Value
            End Set
        End Property
        ''' <summary>
        ''' String footer for the receipt; the copy count lives in Ticket_Recibo_Copias.
        ''' </summary>
        Public Property TicketRecibo_Pie() As String
            Get
                Return _TicketRecibo_Pie
            End Get
            Set(ByVal Value As String)
                _TicketRecibo_Pie = Value
            End Set
        End Property
        ''' <summary>
        ''' Integer day count with no link to Dias_PVD or the numbered day counts.
        ''' </summary>
        Public Property Dias_Inicio_PVD() As Integer
            Get
                Return _Dias_Inicio_PVD
            End Get
            Set(ByVal value As Integer)
                _Dias_Inicio_PVD = value
            End Set
        End Property
        ''' <summary>
        ''' Integer term; 0 until set.
        ''' </summary>
        Public Property Plazo_Proforma() As Integer
            Get
                Return _Plazo_Proforma
            End Get
            Set(ByVal Value As Integer)
                _Plazo_Proforma = Value
            End Set
        End Property
        ''' <summary>
        ''' First of three numbered day counts, each with its own field and no shared validation.
        ''' </summary>
        Public Property Dias_PVD_1() As Integer
            Get
                Return _Dias_PVD_1
            End Get
            Set(ByVal Value As Integer)
                _Dias_PVD_1 = Value
            End Set
        End Property
        Public Property Dias_PVD_2() As Integer
            Get
                Return _Dias_PVD_2
            End Get
            Set(ByVal Value As Integer)
                _Dias_PVD_2 = Value
            End Set
        End Property
        Public Property Dias_PVD_3() As Integer
            Get
                Return _Dias_PVD_3
            End Get
            Set(ByVal Value As Integer)
                _Dias_PVD_3 = Value
            End Set
        End Property

        ''' <summary>
        ''' Currency identifier; 0 until assigned.
        ''' </summary>
        Public Property Moneda_Local() As Integer
            Get
                Return _Moneda_Local
            End Get
            Set(ByVal Value As Integer)
                _Moneda_Local = Value
            End Set
        End Property
        ''' <summary>
        ''' Second currency identifier, stored independently of Moneda_Local.
        ''' </summary>
        Public Property Moneda_Dolar() As Integer
            Get
                Return _Moneda_Dolar
            End Get
            Set(ByVal Value As Integer)
                _Moneda_Dolar = Value
            End Set
        End Property
        ''' <summary>
        ''' Double stored with whatever scale the caller uses.
        ''' </summary>
        Public Property Porc_Margen_Gasto() As Double
            Get
                Return _Porc_Margen_Gasto
            End Get
            Set(ByVal Value As Double)
                _Porc_Margen_Gasto = Value
            End Set
        End Property
        ''' <summary>
        ''' Integer line count; readers get 0 from an unset instance.
        ''' </summary>
        Public Property Cant_Lineas_Fact() As Integer
            Get
                Return _Cant_Lineas_Fact
            End Get
            Set(ByVal Value As Integer)
                _Cant_Lineas_Fact = Value
            End Set
        End Property
        ''' <summary>
        ''' Integer movement type pass-through.
        ''' </summary>
        Public Property Tipo_Mov_Distribucion() As Integer
            Get
                Return _Tipo_Mov_Distribucion
            End Get
            Set(ByVal Value As Integer)
                _Tipo_Mov_Distribucion = Value
            End Set
        End Property
        ''' <summary>
        ''' Reads and writes _Desp_Status_Tiempo, whose name differs from this property's.
        ''' </summary>
        Public Property Tiempo_Alistar_Despacho() As Integer
            Get
                Return _Desp_Status_Tiempo
            End Get
            Set(ByVal Value As Integer)
                _Desp_Status_Tiempo = Value
            End Set
        End Property
        ''' <summary>
        ''' Boolean pass-through; the class applies no discount rule itself.
        ''' </summary>
        Public Property DescuentoMaximo_Venta() As Boolean
            Get
                Return _DescuentoMaximo_Venta
            End Get
            Set(ByVal value As Boolean)
                _DescuentoMaximo_Venta = value
            End Set
        End Property
        ''' <summary>
        ''' Boolean pass-through.
        ''' </summary>
        Public Property CargarPedidoCompleto() As Boolean
            Get
                Return _CargarPedidoCompleto
            End Get
            Set(ByVal value As Boolean)
                _CargarPedidoCompleto = value
            End Set
        End Property
        ''' <summary>
        ''' Boolean pass-through.
        ''' </summary>
        Public Property GuardarSeriePV() As Boolean
            Get
                Return _GuardarSeriePV
            End Get
            Set(ByVal value As Boolean)
                _GuardarSeriePV = value
            End Set
        End Property
        ''' <summary>
        ''' Boolean pass-through.
        ''' </summary>
        Public Property CargarGarantiasVencidas() As Boolean
            Get
                Return _CargarGarantiasVencidas
            End Get
            Set(ByVal value As Boolean)
                _CargarGarantiasVencidas = value
            End Set
        End Property
        ''' <summary>
        ''' Try/Catch getter returning the stored flag; False on a new instance.
        ''' </summary>
        Public Property MostrarDescuentoProformaPrefac() As Boolean
            Get
                Try
                    Return _MostrarDescuentoProformaPrefac
                Catch ex As Exception
                    Return False
                End Try
            End Get
            Set(ByVal Value As Boolean)
                _MostrarDescuentoProformaPrefac = Value
            End Set
        End Property

        'Mejora Cedi
        Public Property Sucursal_Principal() As Integer
            Get
                Return _Sucursal_Principal
            End Get
            Set(ByVal value As Integer)
                _Sucursal_Principal = value
            End Set
        End Property
        'Mejora Recibo 
        Public Property Ticket_Recibo_Copias() As Integer
            Get
                Return _TicketRecibo_Copias
            End Get
            Set(ByVal value As Integer)
                _TicketRecibo_Copias = value
            End Set
        End Property
        'Mejora Anulacion Apartado 
        Public Property Ticket_Anulacion_Apartado_Pie() As String
            Get
                Return _Ticket_Anulacion_Apartado_Pie
            End Get
            Set(ByVal Value As String)
                _Ticket_Anulacion_Apartado_Pie = Value
            End Set
        End Property
        ''' <summary>
        ''' Integer copy count paired with the footer above.
        ''' </summary>
        Public Property Ticket_Anulacion_Apartado_Copias() As Integer
            Get
                Return _Ticket_Anulacion_Apartado_Copias
            End Get
            Set(ByVal Value As Integer)
                _Ticket_Anulacion_Apartado_Copias = Value
            End Set
        End Property

        'Corte Facturacion
        Public Property CEDI_Corte_Fact() As Boolean
            Get
                Try
                    Return _CEDI_Corte_Fact
                Catch ex As Exception
                    Return CBool("")
                End Try
            End Get

            Set(ByVal Value As Boolean)
                _CEDI_Corte_Fact = Value
            End Set
        End Property

        'Usa validacion de codigo de barra
        Public Property Usa_Validacion_Codigo_Barra() As Boolean
            Get
                Return _Usa_Validacion_Codigo_Barra
            End Get
            Set(ByVal value As Boolean)
                _Usa_Validacion_Codigo_Barra = value
            End Set
        End Property

        'Validacion de codigo de barra es obligada?
        Public Property Validacion_Codigo_Barra_Obligada() As Boolean
            Get
                Return _Validacion_Codigo_Barra_Obligada
            End Get
            Set(ByVal value As Boolean)
                _Validacion_Codigo_Barra_Obligada = value
            End Set
        End Property
        ''' <summary>
        ''' String pass-through; Nothing until assigned.
        ''' </summary>
        Public Property Tipo_Codigo_Barra_Default() As String
            Get
                Return _Tipo_Codigo_Barra_Default
            End Get
            Set(ByVal value As String)
                _Tipo_Codigo_Barra_Default = value
            End Set
        End Property
        ''' <summary>
        ''' Boolean pass-through.
        ''' </summary>
        Public Property Interface_Moneda_Extranjera() As Boolean
            Get
                Return _Interface_Moneda_Extranjera
            End Get
            Set(ByVal Value As Boolean)
                _Interface_Moneda_Extranjera = Value
            End Set
        End Property

        ''' <summary>
        ''' String, so any leading zeros in the value are kept.
        ''' </summary>
        Public Property GS1_Codigo_Pais() As String
            Get
                Return _GS1_Codigo_Pais
            End Get
            Set(ByVal Value As String)
                _GS1_Codigo_Pais = Value
            End Set
        End Property
        ''' <summary>
        ''' String pass-through with the same leading-zero behaviour as the country code.
        ''' </summary>
        Public Property GS1_Codigo_Empresa() As String
            Get
                Return _GS1_Codigo_Empresa
            End Get
            Set(ByVal Value As String)
                _GS1_Codigo_Empresa = Value
            End Set
        End Property

        ''' <summary>
        ''' Integer pass-through to _Gasto_Entrada.
        ''' </summary>
        Public Property Gasto_Entrada() As Integer
            Get
                Return _Gasto_Entrada
            End Get
            Set(ByVal value As Integer)
                _Gasto_Entrada = value
            End Set
        End Property
        ''' <summary>
        ''' Integer pass-through to _Gasto_Salida.
        ''' </summary>
        Public Property Gasto_Salida() As Integer
            Get
                Return _Gasto_Salida
            End Get
            Set(ByVal value As Integer)
                _Gasto_Salida = value
            End Set
        End Property

        ''' <summary>
        ''' Boolean stored apart from the tolerated amount.
        ''' </summary>
        Public Property Se_Cobran_Faltantes_Caja() As Boolean
            Get
                Return _Se_Cobran_Faltantes_Caja
            End Get
            Set(ByVal value As Boolean)
                _Se_Cobran_Faltantes_Caja = value
            End Set
        End Property

        ''' <summary>
        ''' Double amount; 0.0 until assigned.
        ''' </summary>
        Public Property Monto_Maximo_Tolerado_Faltante_Caja() As Double
            Get
                Return _Monto_Maximo_Tolerado_Faltante_Caja
            End Get
            Set(ByVal value As Double)
                _Monto_Maximo_Tolerado_Faltante_Caja = value
            End Set
        End Property

        ''' <summary>
        ''' One of three independent CEDI flags.
        ''' </summary>
        Public Property Verifica_Existencia_CEDI_Web() As Boolean
            Get
                Return _Verifica_Existencia_CEDI_Web
            End Get
            Set(ByVal Value As Boolean)
                _Verifica_Existencia_CEDI_Web = Value
            End Set
        End Property

        ''' <summary>
        ''' Boolean pass-through.
        ''' </summary>
        Public Property Verifica_Existencia_CEDI_Pedido() As Boolean
            Get
                Return _Verifica_Existencia_CEDI_Pedido
            End Get
            Set(ByVal Value As Boolean)
                _Verifica_Existencia_CEDI_Pedido = Value
            End Set
        End Property

        ''' <summary>
        ''' Boolean pass-through.
        ''' </summary>
        Public Property Verifica_Maximo_CEDI_Pedido() As Boolean
            Get
                Return _Verifica_Maximo_CEDI_Pedido
            End Get
            Set(ByVal Value As Boolean)
                _Verifica_Maximo_CEDI_Pedido = Value
            End Set
        End Property

        ''' <summary>
        ''' Boolean pass-through.
        ''' </summary>
        Public Property Forma_Precio_Ult_Costo() As Boolean
            Get
                Return _Forma_Precio_Ult_Costo
            End Get
            Set(ByVal Value As Boolean)
                _Forma_Precio_Ult_Costo = Value
            End Set
        End Property

        ''' <summary>
        ''' Boolean pass-through; independent of MostrarExistencias.
        ''' </summary>
        Public Property MostrarUbicaciones() As Boolean
            Get
                Return _MostrarUbicaciones
            End Get
            Set(ByVal Value As Boolean)
                _MostrarUbicaciones = Value
            End Set
        End Property

        ''' <summary>
        ''' Boolean pass-through.
        ''' </summary>
        Public Property MostrarExistencias() As Boolean
            Get
                Return _MostrarExistencias
            End Get
            Set(ByVal Value As Boolean)
                _MostrarExistencias = Value
            End Set
        End Property

        ''' <summary>
        ''' Integer day limit; 0 until assigned.
        ''' </summary>
        Public Property Dias_Maximo_NC_Forma_Pago() As Integer
            Get
                Return _Dias_Maximo_NC_Forma_Pago
            End Get
            Set(ByVal Value As Integer)
                _Dias_Maximo_NC_Forma_Pago = Value
            End Set
        End Property

        ''' <summary>
        ''' Free String; any value is accepted.
        ''' </summary>
        Public Property Manejo_Costo_Devoluciones() As String
            Get
                Return _Manejo_Costo_Devoluciones
            End Get
            Set(ByVal Value As String)
                _Manejo_Costo_Devoluciones = Value
            End Set
        End Property

        ''' <summary>
        ''' String pass-through, unlike the Integer movement properties.
        ''' </summary>
        Public Property Vale_Movimiento_Traslado() As String
            Get
                Return _Vale_Movimiento_Traslado
            End Get
            Set(ByVal Value As String)
                _Vale_Movimiento_Traslado = Value
            End Set
        End Property

        ''' <summary>
        ''' Keeps the Sucural spelling of its field.
        ''' </summary>
        Public Property Recepcion_Vale_Diferente_Sucural() As Boolean
            Get
                Return _Recepcion_Vale_Diferente_Sucural
            End Get
            Set(ByVal Value As Boolean)
                _Recepcion_Vale_Diferente_Sucural = Value
            End Set
        End Property

        ''' <summary>
        ''' String pass-through.
        ''' </summary>
        Public Property RptSistemaFactCedi() As String
            Get
                Return _RptSistemaFactCedi
            End Get
            Set(ByVal Value As String)
                _RptSistemaFactCedi = Value
            End Set
        End Property

        ''' <summary>
        ''' String account pass-through.
        ''' </summary>
        Public Property Ajuste_Menudeo_Salida() As String
            Get
                Return _Ajuste_Menudeo_Salida
            End Get
            Set(ByVal value As String)
                _Ajuste_Menudeo_Salida = value
            End Set
        End Property

        ''' <summary>
        ''' String account pass-through for the entry side.
        ''' </summary>
        Public Property Ajuste_Menudeo_Entrada() As String
            Get
                Return _Ajuste_Menudeo_Entrada
            End Get
            Set(ByVal value As String)
                _Ajuste_Menudeo_Entrada = value
            End Set
        End Property

        ''' <summary>
        ''' Boolean pass-through.
        ''' </summary>
        Public Property Comprometer_Existencia_Express_Preventa() As Boolean
            Get
                Return _Comprometer_Existencia_Express_Preventa
            End Get
            Set(ByVal value As Boolean)
                _Comprometer_Existencia_Express_Preventa = value
            End Set
        End Property
        ''' <summary>
        ''' Only reflects what a caller assigned; the class never sets it when other properties are
        ''' filled.
        ''' </summary>
        Public Property Parametrizado() As Boolean
            Get
                Return _Parametrizado
            End Get
            Set(ByVal Value As Boolean)
                _Parametrizado = Value
            End Set
        End Property

        ''' <summary>
        ''' Boolean pass-through.
        ''' </summary>
        Public Property Factor_Venta_Requerido() As Boolean
            Get
                Return _Factor_Venta_Requerido
            End Get
            Set(ByVal Value As Boolean)
                _Factor_Venta_Requerido = Value
            End Set
        End Property

        ''' <summary>
        ''' Integer copy count; 0 until set.
        ''' </summary>
        Public Property Recibo_CXC_Copias() As Integer
            Get
                Return _Recibo_CXC_Copias
            End Get
            Set(ByVal Value As Integer)
                _Recibo_CXC_Copias = Value
            End Set
        End Property

        ''' <summary>
        ''' Property name adds underscores that its field _ValidaFacturasDuplicadasProveedor lacks.
        ''' </summary>
        Public Property Valida_Facturas_Duplicadas_Proveedor() As Boolean
            Get
                Return _ValidaFacturasDuplicadasProveedor
            End Get
            Set(ByVal Value As Boolean)
                _ValidaFacturasDuplicadasProveedor = Value
            End Set
        End Property

        ''' <summary>
        ''' Boolean pass-through.
        ''' </summary>
        Public Property Tipo_Precio_Sucursal() As Boolean
            Get
                Return _Tipo_Precio_Sucursal
            End Get
            Set(ByVal Value As Boolean)
                _Tipo_Precio_Sucursal = Value
            End Set
        End Property
        ''' <summary>
        ''' Boolean pass-through.
        ''' </summary>
        Public Property Aplicar_Recibos_Sin_Asociar_Facturas() As Boolean
            Get
                Return _Aplicar_Recibos_Sin_Asociar_Facturas
            End Get
            Set(ByVal Value As Boolean)
                _Aplicar_Recibos_Sin_Asociar_Facturas = Value
            End Set
        End Property

        ''' <summary>
        ''' String pass-through.
        ''' </summary>
        Public Property Actualizador_Ruta() As String
            Get
                Return _Actualizador_Ruta
            End Get
            Set(ByVal Value As String)
                _Actualizador_Ruta = Value
            End Set
        End Property

        ''' <summary>
        ''' Boolean pass-through.
        ''' </summary>
        Public Property Actualizador_UtilizaFTP() As Boolean
            Get
                Return _Actualizador_UtilizaFTP
            End Get
            Set(ByVal Value As Boolean)
                _Actualizador_UtilizaFTP = Value
            End Set
        End Property

        ''' <summary>
        ''' String pass-through.
        ''' </summary>
        Public Property Actualizador_Usuario() As String
            Get
                Return _Actualizador_Usuario
            End Get
            Set(ByVal Value As String)
                _Actualizador_Usuario = Value
            End Set
        End Property

        ''' <summary>
        ''' String pass-through; the class does not transform the value.
        ''' </summary>
        Public Property Actualizador_Password() As String
            Get
                Return _Actualizador_Password
            End Get
            Set(ByVal Value As String)
                _Actualizador_Password = Value
            End Set
        End Property

        ''' <summary>
        ''' Converts between the Integer it exposes and the String it stores on every access.
        ''' </summary>
        Public Property Dias_Mostrar_Web_HH_Orden() As Integer
            Get
                ' CInt parses the stored text: after setting 30 the field holds "30" and this
                ' returns 30; text that is not numeric makes CInt throw InvalidCastException.
                Return CInt(_Dias_Mostrar_Web_HH_Orden)
            End Get
            Set(ByVal Value As Integer)
                ' CStr turns the Integer into its text form, e.g. 30 becomes "30", which CInt
                ' reads back to the same number.
                _Dias_Mostrar_Web_HH_Orden = CStr(Value)
            End Set
        End Property

        ''' <summary>
        ''' Same Integer-over-String conversion as Dias_Mostrar_Web_HH_Orden.
        ''' </summary>
        Public Property Dias_Mostrar_Web_HH_Boleta() As Integer
            Get
                ' Parses the stored text with CInt; values written by the setter parse back
                ' unchanged.
                Return CInt(_Dias_Mostrar_Web_HH_Boleta)
            End Get
            Set(ByVal Value As Integer)
                ' Stores the Integer as text for the getter to parse.
                _Dias_Mostrar_Web_HH_Boleta = CStr(Value)
            End Set
        End Property

        ''' <summary>
        ''' Boolean pass-through.
        ''' </summary>
        Public Property Compra_Dirigida_Auditar() As Boolean
            Get
                Return _Compra_Dirigida_Auditar
            End Get
            Set(ByVal Value As Boolean)
                _Compra_Dirigida_Auditar = Value
            End Set
        End Property

        ''' <summary>
        ''' Boolean pass-through.
        ''' </summary>
        Public Property Compra_Dirigida_Crea_Orden_Local() As Boolean
            Get
                Return _Compra_Dirigida_Crea_Orden_Local
            End Get
            Set(ByVal Value As Boolean)
                _Compra_Dirigida_Crea_Orden_Local = Value
            End Set
        End Property

        ''' <summary>
        ''' Boolean pass-through.
        ''' </summary>
        Public Property Maestro_Compra_Dirigida() As Boolean
            Get
                Return _Maestro_Compra_Dirigida
            End Get
            Set(ByVal Value As Boolean)
                _Maestro_Compra_Dirigida = Value
            End Set
        End Property

        ''' <summary>
        ''' The only way into the private field _Validar_Totales_Factura_Proveedor.
        ''' </summary>
        Public Property Validar_Totales_Factura_Proveedor() As Boolean
            Get
                Return _Validar_Totales_Factura_Proveedor
            End Get
            Set(ByVal value As Boolean)
                _Validar_Totales_Factura_Proveedor = value
            End Set
        End Property
        ''' <summary>
        ''' String pass-through.
        ''' </summary>
        Public Property Estado_Prefactura_Movil() As String
            Get
                Return _Estado_Prefactura_Movil
            End Get
            Set(ByVal Value As String)
                _Estado_Prefactura_Movil = Value
            End Set
        End Property
        ''' <summary>
        ''' Any Integer is accepted: setting 2 stores 2.
        ''' </summary>
        Public Property Tipo_Asiento() As Integer
            Get
                Return _Tipo_Asiento
            End Get
            Set(ByVal Value As Integer)
                _Tipo_Asiento = Value
            End Set
        End Property

        ''' <summary>
        ''' String pass-through.
        ''' </summary>
        Public Property Num_Resolucion_Sistema() As String
            Get
                Return _Num_Resolucion_Sistema
            End Get
            Set(ByVal Value As String)
                _Num_Resolucion_Sistema = Value
            End Set
        End Property

        ''' <summary>
        ''' Returns Date.MinValue until assigned, so readers can compare against that to detect an
        ''' unset date.
        ''' </summary>
        Public Property Fecha_Resolucion_Sistema() As Date
            Get
                Return _Fecha_Resolucion_Sistema
            End Get
            Set(ByVal Value As Date)
                _Fecha_Resolucion_Sistema = Value
            End Set
        End Property

        ''' <summary>
        ''' Integer percentage; no range check.
        ''' </summary>
        Public Property Porc_Alerta_PV() As Integer
            Get
                Return _Porc_Alerta_PV
            End Get
            Set(ByVal Value As Integer)
                _Porc_Alerta_PV = Value
            End Set
        End Property

        ''' <summary>
        ''' Integer percentage; no range check.
        ''' </summary>
        Public Property Porc_Alerta_Rep() As Integer
            Get
                Return _Porc_Alerta_Rep
            End Get
            Set(ByVal Value As Integer)
                _Porc_Alerta_Rep = Value
            End Set
        End Property

        ''' <summary>
        ''' Boolean pass-through.
        ''' </summary>
        Public Property Imprimir_NombreCorto() As Boolean
            Get
                Return _Imprimir_NombreCorto
            End Get
            Set(ByVal Value As Boolean)
                _Imprimir_NombreCorto = Value
            End Set
        End Property

        ''' <summary>
        ''' Boolean pass-through.
        ''' </summary>
        Public Property Imprimir_NombreCortoProforma() As Boolean
            Get
                Return _Imprimir_NombreCortoProforma
            End Get
            Set(ByVal Value As Boolean)
                _Imprimir_NombreCortoProforma = Value
            End Set
        End Property

        ''' <summary>
        ''' Double amount, 0.0 until assigned.
        ''' </summary>
        Public Property MontoMAX_ImprimeNIT() As Double
            Get
                Return _MontoMAX_ImprimeNIT
            End Get
            Set(ByVal Value As Double)
                _MontoMAX_ImprimeNIT = Value
            End Set
        End Property

        ''' <summary>
        ''' Boolean pass-through.
        ''' </summary>
        Public Property ImprimirNIT_POS() As Boolean
            Get
                Return _ImprimirNIT_POS
            End Get
            Set(ByVal Value As Boolean)
                _ImprimirNIT_POS = Value
            End Set
        End Property

        ''' <summary>
        ''' Boolean pass-through.
        ''' </summary>
        Public Property ImprimirDUI_POS() As Boolean
            Get
                Return _ImprimirDUI_POS
            End Get
            Set(ByVal Value As Boolean)
                _ImprimirDUI_POS = Value
            End Set
        End Property

        ''' <summary>
        ''' Boolean pass-through.
        ''' </summary>
        Public Property ImprimirComprobante_TranDia() As Boolean
            Get
                Return _ImprimirComprobante_TranDia
            End Get
            Set(ByVal Value As Boolean)
                _ImprimirComprobante_TranDia = Value
            End Set
        End Property


        ''' <summary>
        ''' Each print flag from here down is an independent Boolean; none implies another.
        ''' </summary>
        Public Property Imprimir_Resolucion_Sistema() As Boolean
            Get
                Return _Imprimir_Resolucion_Sistema
            End Get
            Set(ByVal Value As Boolean)
                _Imprimir_Resolucion_Sistema = Value
            End Set
        End Property

        Public Property Imprimir_Serie_Resolucion_Caja() As Boolean
            Get
                Return _Imprimir_Serie_Resolucion_Caja
            End Get
            Set(ByVal Value As Boolean)
                _Imprimir_Serie_Resolucion_Caja = Value
            End Set
        End Property

        ''' <summary>
        ''' Boolean pass-through.
        ''' </summary>
        Public Property Imprimir_IVA_DL() As Boolean
            Get
                Return _Imprimir_IVA_DL
            End Get
            Set(ByVal value As Boolean)
                _Imprimir_IVA_DL = value
            End Set
        End Property

        ''' <summary>
        ''' Boolean pass-through.
        ''' </summary>
        Public Property Imprimir_Numero_Registro() As Boolean
            Get
                Return _Imprimir_Numero_Registro
            End Get
            Set(ByVal value As Boolean)
                _Imprimir_Numero_Registro = value
            End Set
        End Property
        ''' <summary>
        ''' Boolean pass-through.
        ''' </summary>
        Public Property Imprimir_Giro() As Boolean
            Get
                Return _Imprimir_Giro
            End Get
            Set(ByVal value As Boolean)
                _Imprimir_Giro = value
            End Set
        End Property

        ''' <summary>
        ''' Boolean pass-through.
        ''' </summary>
        Public Property Imprimir_Resolucion_Caja_Encabezado() As Boolean
            Get
                Return _Imprimir_Resolucion_Caja_Encabezado
            End Get
            Set(ByVal value As Boolean)
                _Imprimir_Resolucion_Caja_Encabezado = value
            End Set
        End Property

        ''' <summary>
        ''' Double, so fractional values set by callers come back unchanged.
        ''' </summary>
        Public Property Dias_Journal_Elec() As Double
            Get
                Return _Dias_Journal_Elec
            End Get
            Set(ByVal Value As Double)
                _Dias_Journal_Elec = Value
            End Set
        End Property

        ''' <summary>
        ''' Integer month count; 0 until set.
        ''' </summary>
        Public Property Cantidad_Meses_Devolucion() As Integer
            Get
                Return _Cantidad_Meses_Devolucion
            End Get
            Set(ByVal Value As Integer)
                _Cantidad_Meses_Devolucion = Value
            End Set
        End Property

        ''' <summary>
        ''' Boolean pass-through.
        ''' </summary>
        Public Property Cedi_PVD_Base_Sucursal() As Boolean
            Get
                Return _Cedi_PVD_Base_Sucursal
            End Get
            Set(ByVal Value As Boolean)
                _Cedi_PVD_Base_Sucursal = Value
            End Set
        End Property

        ''' <summary>
        ''' Integer movement identifier pass-through.
        ''' </summary>
        Public Property Movimiento_Traslado_Exceso() As Integer
            Get
                Return _Movimiento_Traslado_Exceso
            End Get
            Set(ByVal Value As Integer)
                _Movimiento_Traslado_Exceso = Value
            End Set
        End Property

        ''' <summary>
        ''' Backed by _Url_Servicios_FE, whose plural spelling differs from this property's name.
        ''' </summary>
        Public Property Url_Servicio_FE() As String
            Get
                Return _Url_Servicios_FE
            End Get
            Set(ByVal Value As String)
                _Url_Servicios_FE = Value
            End Set
        End Property

        ''' <summary>
        ''' String pass-through to the private field.
        ''' </summary>
        Public Property Usuario_Servicio_FE() As String
            Get
                Return _Usuario_Servicio_FE
            End Get
            Set(ByVal Value As String)
                _Usuario_Servicio_FE = Value
            End Set
        End Property

        ''' <summary>
        ''' String pass-through to the private field.
        ''' </summary>
        Public Property Password_Servicios_FE() As String
            Get
                Return _Password_Servicios_FE
            End Get
            Set(ByVal Value As String)
                _Password_Servicios_FE = Value
            End Set
        End Property

        ''' <summary>
        ''' Independent of whether the service URL and credentials are filled.
        ''' </summary>
        Public Property Utiliza_Factura_Electronica() As Boolean
            Get
                Return _Utiliza_Factura_Electronica
            End Get
            Set(ByVal Value As Boolean)
                _Utiliza_Factura_Electronica = Value
            End Set
        End Property
        ''' <summary>
        ''' String pass-through to the private field.
        ''' </summary>
        Public Property InterfazCedi_Direccion() As String
            Get
                Return _InterfazCedi_Direccion
            End Get
            Set(ByVal Value As String)
                _InterfazCedi_Direccion = Value
            End Set
        End Property
        ''' <summary>
        ''' String pass-through.
        ''' </summary>
        Public Property InterfazCedi_Usuario() As String
            Get
                Return _InterfazCedi_Usuario
            End Get
            Set(ByVal Value As String)
                _InterfazCedi_Usuario = Value
            End Set
        End Property
        ''' <summary>
        ''' String pass-through.
        ''' </summary>
        Public Property InterfazCedi_Password() As String
            Get
                Return _InterfazCedi_Password
            End Get
            Set(ByVal Value As String)
                _InterfazCedi_Password = Value
            End Set
        End Property

        ''' <summary>
        ''' Stored apart from the proxy name and credentials.
        ''' </summary>
        Public Property InterfazCedi_UsaProxy() As Boolean
            Get
                Return _InterfazCedi_UsaProxy
            End Get
            Set(ByVal Value As Boolean)
                _InterfazCedi_UsaProxy = Value
            End Set
        End Property

        ''' <summary>
        ''' String pass-through.
        ''' </summary>
        Public Property InterfazCedi_NombreProxy() As String
            Get
                Return _InterfazCedi_NombreProxy
            End Get
            Set(ByVal Value As String)
                _InterfazCedi_NombreProxy = Value
            End Set
        End Property

        ''' <summary>
        ''' String pass-through.
        ''' </summary>
        Public Property InterfazCedi_Dominio() As String
            Get
                Return _InterfazCedi_Dominio
            End Get
            Set(ByVal Value As String)
                _InterfazCedi_Dominio = Value
            End Set
        End Property

        ''' <summary>
        ''' String pass-through.
        ''' </summary>
        Public Property InterfazCedi_UsuarioProxy() As String
            Get
                Return _InterfazCedi_UsuarioProxy
            End Get
            Set(ByVal Value As String)
                _InterfazCedi_UsuarioProxy = Value
            End Set
        End Property

        ''' <summary>
        ''' String pass-through.
        ''' </summary>
        Public Property InterfazCedi_PasswordProxy() As String
            Get
                Return _InterfazCedi_PasswordProxy
            End Get
            Set(ByVal Value As String)
                _InterfazCedi_PasswordProxy = Value
            End Set
        End Property

        ''' <summary>
        ''' Returns the stored count, which is 0 for a new instance.
        ''' </summary>
        Public Property Boletaje_CantidadXDia() As Integer
            Get
                Try
                    Return _Boletaje_CantidadXDia
                Catch ex As Exception
                    Return 1
                End Try
            End Get
            Set(ByVal Value As Integer)
                _Boletaje_CantidadXDia = Value
            End Set
        End Property

        ''' <summary>
        ''' An unset instance returns Nothing from the field, not the "" named in the Catch.
        ''' </summary>
        Public Property Boletaje_DiasAContar() As String
            Get
                Try
                    Return _Boletaje_DiasAContar
                Catch ex As Exception
                    Return ""
                End Try
            End Get
            Set(ByVal Value As String)
                _Boletaje_DiasAContar = Value
            End Set
        End Property

        ''' <summary>
        ''' Returns False for an unset instance; the True in the Catch is not what the field default
        ''' gives.
        ''' </summary>
        Public Property Boletaje_Activo() As Boolean
            Get
                Try
                    Return _Boletaje_Activo
                Catch ex As Exception
                    Return True
                End Try
            End Get
            Set(ByVal Value As Boolean)
                _Boletaje_Activo = Value
            End Set
        End Property
        ''' <summary>
        ''' Returns 0 for an unset instance, not the 1 named in the Catch.
        ''' </summary>
        Public Property Boletaje_ConteoVeces() As Integer
            Get
                Try
                    Return _Boletaje_ConteoVeces
                Catch ex As Exception
                    Return 1
                End Try
            End Get
            Set(ByVal Value As Integer)
                _Boletaje_ConteoVeces = Value
            End Set
        End Property

        ''' <summary>
        ''' Returns Date.MinValue until assigned.
        ''' </summary>
        Public Property Boletaje_Fecha_Inicio() As Date
            Get
                Return _Boletaje_Fecha_Inicio
            End Get
            Set(ByVal Value As Date)
                _Boletaje_Fecha_Inicio = Value
            End Set
        End Property

        ''' <summary>
        ''' Returns Nothing until assigned.
        ''' </summary>
        Public Property Boletaje_Tipo() As String
            Get
                Try
                    Return _Boletaje_Tipo
                Catch ex As Exception
                    Return ""
                End Try
            End Get
            Set(ByVal Value As String)
                _Boletaje_Tipo = Value
            End Set
        End Property
        ''' <summary>
        ''' Returns 0 for an unset instance.
        ''' </summary>
        Public Property Boletaje_Frecuencia() As Integer
            Get
                Try
                    Return _Boletaje_Frecuencia
                Catch ex As Exception
                    Return 1
                End Try
            End Get
            Set(ByVal Value As Integer)
                _Boletaje_Frecuencia = Value
            End Set
        End Property

        ''' <summary>
        ''' Pass-through to the private flag.
        ''' </summary>
        Public Property Permite_Multiples_Impuestos() As Boolean
            Get
                Return _Permite_Multiples_Impuestos
            End Get
            Set(ByVal Value As Boolean)
                _Permite_Multiples_Impuestos = Value
            End Set
        End Property

        ''' <summary>
        ''' Pass-through to the private flag.
        ''' </summary>
        Public Property Genera_NC_Facturacion() As Boolean
            Get
                Return _Genera_NC_Facturacion
            End Get
            Set(ByVal Value As Boolean)
                _Genera_NC_Facturacion = Value
            End Set
        End Property

        ''' <summary>
        ''' Double stored as given; a new instance returns 0.0.
        ''' </summary>
        Public Property ToleranciaRedondeo() As Double
            Get
                Return _ToleranciaRedondeo
            End Get
            Set(ByVal value As Double)
                _ToleranciaRedondeo = value
            End Set
        End Property

        ''' <summary>
        ''' Integer pass-through to the private field; values other than 0 and 1 are accepted.
        ''' </summary>
        Public Property Ajuste_Costo_Nota_Credito() As Integer
            Get
                Return _Ajuste_Costo_Nota_Credito
            End Get
            Set(ByVal Value As Integer)
                _Ajuste_Costo_Nota_Credito = Value
            End Set
        End Property

        ''' <summary>
        ''' String pass-through to the private field.
        ''' </summary>
        Public Property Url_Consulta_Articulo() As String
            Get
                Return _Url_Consulta_Articulo
            End Get
            Set(ByVal Value As String)
                _Url_Consulta_Articulo = Value
            End Set
        End Property

        ''' <summary>
        ''' Integer pass-through; no unit or bound is enforced.
        ''' </summary>
        Public Property ImpresoraFiscal_Num_Reintentos() As Integer
            Get
                Return _ImpresoraFiscal_Num_Reintentos
            End Get
            Set(ByVal Value As Integer)
                _ImpresoraFiscal_Num_Reintentos = Value
            End Set
        End Property

        ''' <summary>
        ''' Integer pass-through.
        ''' </summary>
        Public Property ImpresoraFiscal_Intervalo_Reintentos() As Integer
            Get
                Return _ImpresoraFiscal_Intervalo_Reintentos
            End Get
            Set(ByVal Value As Integer)
                _ImpresoraFiscal_Intervalo_Reintentos = Value
            End Set
        End Property

        ''' <summary>
        ''' Integer pass-through.
        ''' </summary>
        Public Property ImpresoraFiscal_Maximo_Tiempo_Espera() As Integer
            Get
                Return _ImpresoraFiscal_Maximo_Tiempo_Espera
            End Get
            Set(ByVal Value As Integer)
                _ImpresoraFiscal_Maximo_Tiempo_Espera = Value
            End Set
        End Property

        ''' <summary>
        ''' String pass-through.
        ''' </summary>
        Public Property ImpresoraFiscal_Notas_Encabezado1() As String
            Get
                Return _ImpresoraFiscal_Notas_Encabezado1
            End Get
            Set(ByVal Value As String)
                _ImpresoraFiscal_Notas_Encabezado1 = Value
            End Set
        End Property

        ''' <summary>
        ''' String pass-through.
        ''' </summary>
        Public Property ImpresoraFiscal_Notas_Encabezado2() As String
            Get
                Return _ImpresoraFiscal_Notas_Encabezado2
            End Get
            Set(ByVal Value As String)
                _ImpresoraFiscal_Notas_Encabezado2 = Value
            End Set
        End Property

        ''' <summary>
        ''' String pass-through.
        ''' </summary>
        Public Property ImpresoraFiscal_Notas_Pie1() As String
            Get
                Return _ImpresoraFiscal_Notas_Pie1
            End Get
            Set(ByVal Value As String)
                _ImpresoraFiscal_Notas_Pie1 = Value
            End Set
        End Property

        ''' <summary>
        ''' String pass-through.
        ''' </summary>
        Public Property ImpresoraFiscal_Notas_Pie2() As String
            Get
                Return _ImpresoraFiscal_Notas_Pie2
            End Get
            Set(ByVal Value As String)
                _ImpresoraFiscal_Notas_Pie2 = Value
            End Set
        End Property

        ' The WhatsApp campaign settings part 020 (TEnvioWhatsApp) sends invoices with.
        Public Property URL_WA As String = ""
        ''' <summary>
        ''' Auto-implemented with no named field in the declarations region; the initializer makes
        ''' it read "" on a new instance rather than Nothing.
        ''' </summary>
        Public Property Token_WA As String = ""
        ''' <summary>
        ''' Auto-implemented; starts as "" like the other properties in this group.
        ''' </summary>
        Public Property WV_Server_WA As String = ""
        ''' <summary>
        ''' Auto-implemented; starts as "".
        ''' </summary>
        Public Property Tipo_Campana_WA As String = ""
        ''' <summary>
        ''' Auto-implemented; starts as "", and becomes Nothing only if a caller assigns Nothing.
        ''' </summary>
        Public Property Id_Campana_WA As String = ""
    End Class
End Namespace
