' Holds one order header record as a flat set of private fields, each exposed through a read/write
' property with no logic of its own. Values enter only through those setters or the public _Clase
' field and leave only through the getters, so any checking or formatting happens in the calling
' code. Initialize is the one method with behaviour: it puts most fields back to fixed defaults
' (empty strings, zero numbers, False flags and a 1900/01/01 date) and fills the TimeSpan fields
' from the local clock. A new instance that never calls Initialize keeps the runtime's own zero
' values instead.
Namespace WELVAVEX.AccesoTablas
''' <summary>
''' No constructor is shown, so a freshly created instance has Nothing in its string fields,
''' 0001-01-01 (Date.MinValue) in its date fields and zero spans; the 1900/01/01 dates and empty
''' strings appear only once Initialize has run.
''' </summary>
Public Class TRegExp_Orden_Encabezado
	'VARIABLES PRIVADAS--------------------------------------------------------------------------------
	Private _Emp_Id As Integer
	Private _CC_Id As Integer
	Private _Orden_Id As Integer
	''' <summary>
	''' Kept as a String although the identifiers around it are Integer, so its cleared value in
	''' Initialize is an empty string, not 0.
	''' </summary>
	Private _Ubicacion_Id As String
	Private _Cliente_Id As Integer
	Private _Zona_Id As Integer
	Private _Repartidor_Id As Integer
	''' <summary>
	''' Status is a String code; _EstatusNombre is a separate field, so setting one never changes
	''' the other, and Initialize clears both to empty strings.
	''' </summary>
	Private _Estatus_id As String
	''' <summary>
	''' Date is a non-nullable value type, so none of these date fields can hold Nothing; after
	''' Initialize each one holds 1900/01/01 until a caller sets it.
	''' </summary>
	Private _Inicio_Registro As Date
	Private _Fin_Registro As Date
	Private _Fec_Activar As Date
	Private _Fec_Despacho As Date
	Private _Fec_Factura As Date
	Private _Fec_Ruta As Date
	Private _Fec_Borrado As Date
	Private _Fec_Terminada As Date
	Private _Fec_Pospuesto As Date
	Private _Fec_Modificado As Date
	''' <summary>
	''' String fields hold Nothing on a new instance and an empty string after Initialize, so code
	''' reading them before a reset must allow for Nothing.
	''' </summary>
	Private _Usuario_Registro As String
	Private _Usuario_Borrado As String
	Private _Usuario_Modificado As String
	''' <summary>
	''' Amounts here are Double, binary floating point, so sums such as 0.1 + 0.2 come out as
	''' 0.30000000000000004 rather than exactly 0.3; the coordinate, weight and volume fields
	''' further down use Decimal instead.
	''' </summary>
	Private _Total As Double
	Private _Num_SubOrdenes As Integer
	Private _Suc_Factura As Integer
	''' <summary>
	''' Boolean fields are False both on a new instance and after Initialize, so a False value
	''' cannot tell an unset flag from one deliberately set to False.
	''' </summary>
	Private _Req_Factura As Boolean
	Private _MonederoTarj_id As String
	Private _Observaciones As String
	Private _Reparto As Integer
	Private _Fec_Ruta_Prom As Date
	Private _CF_Id As Integer
	Private _CF_Tarjeta_Id As String
	Private _Redondeo As Double
	Private _Cambio_Efectivo As Double
	Private _Descuento_Total As Double
	Private _Descuento_Exento As Double
	Private _Descuento_Gravado As Double
	Private _Porc_Desc_Global As Double
	Private _TipoDoc As Integer
	Private _Cliente As String
	Private _Nota_Encabezado As String
	Private _Nota_Pie As String
	Private _Ubicacion_Nombre As String
	Private _Nivel1_Nombre As String
	Private _Nivel2_Nombre As String
	Private _Nivel3_Nombre As String
	Private _Nivel4_Nombre As String
	Private _Ubicacion_Referencia As String
	Private _Ubicacion_Direccion As String
	Private _Ubicacion_Localidad As String
	Private _Ubicacion_Num_Localidad As String
	Private _Color_Nombre As String
	Private _Ubicacion_Lado As String
	Private _Ecommerce As Boolean
	Private _Fec_Imprime As Date
	Private _Identificacion_Id As String
	Private _Orden_SubDoc_Id As Integer
	''' <summary>
	''' Long rather than Integer, so it accepts values above 2,147,483,647; Initialize assigns the
	''' Integer literal 0, which widens to Long without loss.
	''' </summary>
	Private _Eco_Venta_Id As Long
	Private _Suc_Id_eCommerce As Integer
	Private _Tipo_Entrega As String
	Private _Tarjeta_Valida As Boolean
	''' <summary>
	''' Public, unlike every other field, so callers can write it directly or through the Clase
	''' property; both read and write this same storage.
	''' </summary>
	Public _Clase As Integer
	''' <summary>
	''' _Duracion, _Disponible, _Disponible_Positivo and _Estatus_Suborden are the only fields
	''' Initialize does not assign, so after a reset they keep whatever they held before, or their
	''' runtime default on a new instance.
	''' </summary>
	Private _Duracion As Date
	Private _Disponible As Date
	Private _Disponible_Positivo As Boolean
	Private _Estatus_Suborden As String
	Private _claseTraj As String
	Private _Apoyo As String
	''' <summary>
	''' Coordinates, weight and volume use Decimal, which stores base-ten values exactly, so a
	''' latitude such as 19.4326 round-trips without binary rounding; Initialize clears all four to
	''' 0.
	''' </summary>
	Private _Latitud As Decimal
	Private _Longitud As Decimal
	Private _PesoTotal As Decimal
	Private _CubicajeTotal As Decimal
	Private _TipoVehiculo As String
	Private _Telefono As String
	Private _EstatusNombre As String
	Private _Suc_NombreFact As String
	Private _Repartidor_Nombre As String
	''' <summary>
	''' Initialize fills every TimeSpan here with the current time of day rather than zero, so right
	''' after a reset each reads as a span between 00:00:00 and just under 24:00:00, matching the
	''' hour of the reset.
	''' </summary>
	Private _Tiempo_Despacho As TimeSpan
	Private _Tiempo_Orden As TimeSpan
	Private _Tiempo_Maximo_Orden As TimeSpan
	Private _Tiempo_Cambio_Orden As TimeSpan
	Private _Tiempo_Maximo_Despacho As TimeSpan
	Private _Tiempo_Cambio_Despacho As TimeSpan
	Private _Tiempo_Factura As TimeSpan
	Private _Tiempo_Maximo_Factura As TimeSpan
	Private _Tiempo_Cambio_Factura As TimeSpan
	Private _Tiempo_Ruta As TimeSpan
	Private _Tiempo_Maximo_Ruta As TimeSpan
	Private _Tiempo_Cambio_Ruta As TimeSpan
	Private _Tiempo_Retraso As TimeSpan
	Private _Tiempo_Estimado As TimeSpan
	''' <summary>
	''' A Double, not a TimeSpan like the timers above it; Initialize sets it to 0.
	''' </summary>
	Private _Tipo_Trancurrido As Double
	Private _Correo As String
	Private _Liquidada As Boolean
	Private _Usuario_Liquida As Integer
	''' <summary>
	''' Nothing here keeps _Liquidada, _Usuario_Liquida and this date in step, so setting Liquidada
	''' fills neither the date nor the user.
	''' </summary>
	Private _Fec_Liquidada As Date
	'VARIABLES Publicas-----------------------------------------
	Public Property Emp_Id() As Integer
		Get
			Return _Emp_Id
		End Get
		Set(ByVal Value As Integer)
			_Emp_Id = Value
		End Set
	End Property

	Public Property CC_Id() As Integer
		Get
			Return _CC_Id
		End Get
		Set(ByVal Value As Integer)
			_CC_Id = Value
		End Set
	End Property
	Public Property Orden_Id() As Integer
		Get
			Return _Orden_Id
		End Get
		Set(ByVal Value As Integer)
			_Orden_Id = Value
		End Set
	End Property
	Public Property Ubicacion_Id() As String
		Get
			Return _Ubicacion_Id
		End Get
		Set(ByVal Value As String)
			_Ubicacion_Id = Value
		End Set
	End Property
	Public Property Cliente_Id() As Integer
		Get
			Return _Cliente_Id
		End Get
		Set(ByVal Value As Integer)
			_Cliente_Id = Value
		End Set
	End Property
	Public Property Zona_Id() As Integer
		Get
			Return _Zona_Id
		End Get
		Set(ByVal Value As Integer)
			_Zona_Id = Value
		End Set
	End Property
	Public Property Repartidor_Id() As Integer
		Get
			Return _Repartidor_Id
		End Get
		Set(ByVal Value As Integer)
			_Repartidor_Id = Value
		End Set
	End Property
	Public Property Estatus_id() As String
		Get
			Return _Estatus_id
		End Get
		Set(ByVal Value As String)
			_Estatus_id = Value
		End Set
	End Property
	Public Property Inicio_Registro() As Date
		Get
			Return _Inicio_Registro
		End Get
		Set(ByVal Value As Date)
			_Inicio_Registro = Value
		End Set
	End Property
	Public Property Fin_Registro() As Date
		Get
			Return _Fin_Registro
		End Get
		Set(ByVal Value As Date)
			_Fin_Registro = Value
		End Set
	End Property
	Public Property Fec_Activar() As Date
		Get
			Return _Fec_Activar
		End Get
		Set(ByVal Value As Date)
			_Fec_Activar = Value
		End Set
	End Property
	Public Property Fec_Despacho() As Date
		Get
			Return _Fec_Despacho
		End Get
		Set(ByVal Value As Date)
			_Fec_Despacho = Value
		End Set
	End Property
	Public Property Fec_Factura() As Date
		Get
			Return _Fec_Factura
		End Get
		Set(ByVal Value As Date)
			_Fec_Factura = Value
		End Set
	End Property
	Public Property Fec_Ruta() As Date
		Get
			Return _Fec_Ruta
		End Get
		Set(ByVal Value As Date)
			_Fec_Ruta = Value
		End Set
	End Property
	Public Property Fec_Borrado() As Date
		Get
			Return _Fec_Borrado
		End Get
		Set(ByVal Value As Date)
			_Fec_Borrado = Value
		End Set
	End Property
	Public Property Fec_Terminada() As Date
		Get
			Return _Fec_Terminada
		End Get
		Set(ByVal Value As Date)
			_Fec_Terminada = Value
		End Set
	End Property

	Public Property Fec_Pospuesto() As Date
		Get
			Return _Fec_Pospuesto
		End Get
		Set(ByVal Value As Date)
			_Fec_Pospuesto = Value
		End Set
	End Property

	Public Property Fec_Modificado() As Date
		Get
			Return _Fec_Modificado
		End Get
		Set(ByVal Value As Date)
			_Fec_Modificado = Value
		End Set
	End Property
	Public Property Usuario_Registro() As String
		Get
			Return _Usuario_Registro
		End Get
		Set(ByVal Value As String)
			_Usuario_Registro = Value
		End Set
	End Property
	Public Property Usuario_Borrado() As String
		Get
			Return _Usuario_Borrado
		End Get
		Set(ByVal Value As String)
			_Usuario_Borrado = Value
		End Set
	End Property
	Public Property Usuario_Modificado() As String
		Get
			Return _Usuario_Modificado
		End Get
		Set(ByVal Value As String)
			_Usuario_Modificado = Value
		End Set
	End Property
	''' <summary>
	''' No property recomputes Total from Descuento_Total, Redondeo or the other amounts, so callers
	''' must keep these figures consistent themselves.
	''' </summary>
	Public Property Total() As Double
		Get
			Return _Total
		End Get
		Set(ByVal Value As Double)
			_Total = Value
		End Set
	End Property
	Public Property Num_SubOrdenes() As Integer
		Get
			Return _Num_SubOrdenes
		End Get
		Set(ByVal Value As Integer)
			_Num_SubOrdenes = Value
		End Set
	End Property
	Public Property Suc_Factura() As Integer
		Get
			Return _Suc_Factura
		End Get
		Set(ByVal Value As Integer)
			_Suc_Factura = Value
		End Set
	End Property
	Public Property Req_Factura() As Boolean
		Get
			Return _Req_Factura
		End Get
		Set(ByVal Value As Boolean)
			_Req_Factura = Value
		End Set
	End Property
	Public Property MonederoTarj_id() As String
		Get
			Return _MonederoTarj_id
		End Get
		Set(ByVal Value As String)
			_MonederoTarj_id = Value
		End Set
	End Property
	Public Property Observaciones() As String
		Get
			Return _Observaciones
		End Get
		Set(ByVal Value As String)
			_Observaciones = Value
		End Set
	End Property
	Public Property Reparto() As Integer
		Get
			Return _Reparto
		End Get
		Set(ByVal Value As Integer)
			_Reparto = Value
		End Set
	End Property
	Public Property Fec_Ruta_Prom() As Date
		Get
			Return _Fec_Ruta_Prom
		End Get
		Set(ByVal Value As Date)
			_Fec_Ruta_Prom = Value
		End Set
	End Property
	Public Property CF_Id() As Integer
		Get
			Return _CF_Id
		End Get
		Set(ByVal Value As Integer)
			_CF_Id = Value
		End Set
	End Property
	Public Property CF_Tarjeta_Id() As String
		Get
			Return _CF_Tarjeta_Id
		End Get
		Set(ByVal Value As String)
			_CF_Tarjeta_Id = Value
		End Set
	End Property
	Public Property Redondeo() As Double
		Get
			Return _Redondeo
		End Get
		Set(ByVal Value As Double)
			_Redondeo = Value
		End Set
	End Property
	Public Property Cambio_Efectivo() As Double
		Get
			Return _Cambio_Efectivo
		End Get
		Set(ByVal Value As Double)
			_Cambio_Efectivo = Value
		End Set
	End Property
	Public Property Descuento_Total() As Double
		Get
			Return _Descuento_Total
		End Get
		Set(ByVal Value As Double)
			_Descuento_Total = Value
		End Set
	End Property
	Public Property Descuento_Exento() As Double
		Get
			Return _Descuento_Exento
		End Get
		Set(ByVal Value As Double)
			_Descuento_Exento = Value
		End Set
	End Property
	Public Property Descuento_Gravado() As Double
		Get
			Return _Descuento_Gravado
		End Get
		Set(ByVal Value As Double)
			_Descuento_Gravado = Value
		End Set
	End Property
	Public Property Porc_Desc_Global() As Double
		Get
			Return _Porc_Desc_Global
		End Get
		Set(ByVal Value As Double)
			_Porc_Desc_Global = Value
		End Set
	End Property
	Public Property TipoDoc() As Integer
		Get
			Return _TipoDoc
		End Get
		Set(ByVal Value As Integer)
			_TipoDoc = Value
		End Set
	End Property
	Public Property Cliente() As String
		Get
			Return _Cliente
		End Get
		Set(ByVal Value As String)
			_Cliente = Value
		End Set
	End Property
	Public Property Nota_Encabezado() As String
		Get
			Return _Nota_Encabezado
		End Get
		Set(ByVal Value As String)
			_Nota_Encabezado = Value
		End Set
	End Property
	Public Property Nota_Pie() As String
		Get
			Return _Nota_Pie
		End Get
		Set(ByVal Value As String)
			_Nota_Pie = Value
		End Set
	End Property
	Public Property Ubicacion_Nombre() As String
		Get
			Return _Ubicacion_Nombre
		End Get
		Set(ByVal Value As String)
			_Ubicacion_Nombre = Value
		End Set
	End Property
	Public Property Nivel1_Nombre() As String
		Get
			Return _Nivel1_Nombre
		End Get
		Set(ByVal Value As String)
			_Nivel1_Nombre = Value
		End Set
	End Property
	Public Property Nivel2_Nombre() As String
		Get
			Return _Nivel2_Nombre
		End Get
		Set(ByVal Value As String)
			_Nivel2_Nombre = Value
		End Set
	End Property
	Public Property Nivel3_Nombre() As String
		Get
			Return _Nivel3_Nombre
		End Get
		Set(ByVal Value As String)
			_Nivel3_Nombre = Value
		End Set
	End Property
	Public Property Nivel4_Nombre() As String
		Get
			Return _Nivel4_Nombre
		End Get
		Set(ByVal Value As String)
			_Nivel4_Nombre = Value
		End Set
	End Property
	Public Property Ubicacion_Referencia() As String
		Get
			Return _Ubicacion_Referencia
		End Get
		Set(ByVal Value As String)
			_Ubicacion_Referencia = Value
		End Set
	End Property
	Public Property Ubicacion_Direccion() As String
		Get
			Return _Ubicacion_Direccion
		End Get
		Set(ByVal Value As String)
			_Ubicacion_Direccion = Value
		End Set
	End Property
	Public Property Ubicacion_Localidad() As String
		Get
			Return _Ubicacion_Localidad
		End Get
		Set(ByVal Value As String)
			_Ubicacion_Localidad = Value
		End Set
	End Property
	Public Property Ubicacion_Num_Localidad() As String
		Get
			Return _Ubicacion_Num_Localidad
		End Get
		Set(ByVal Value As String)
			_Ubicacion_Num_Localidad = Value
		End Set
	End Property
	Public Property Color_Nombre() As String
		Get
			Return _Color_Nombre
		End Get
		Set(ByVal Value As String)
			_Color_Nombre = Value
		End Set
	End Property
	Public Property Ubicacion_Lado() As String
		Get
			Return _Ubicacion_Lado
		End Get
		Set(ByVal Value As String)
			_Ubicacion_Lado = Value
		End Set
	End Property
	Public Property Ecommerce() As Boolean
		Get
			Return _Ecommerce
		End Get
		Set(ByVal Value As Boolean)
			_Ecommerce = Value
		End Set
	End Property
	Public Property Fec_Imprime() As Date
		Get
			Return _Fec_Imprime
		End Get
		Set(ByVal Value As Date)
			_Fec_Imprime = Value
		End Set
	End Property
	Public Property Identificacion_Id() As String
		Get
			Return _Identificacion_Id
		End Get
		Set(ByVal Value As String)
			_Identificacion_Id = Value
		End Set
	End Property
	Public Property Orden_SubDoc_Id() As Integer
		Get
			Return _Orden_SubDoc_Id
		End Get
		Set(ByVal Value As Integer)
			_Orden_SubDoc_Id = Value
		End Set
	End Property
	Public Property Eco_Venta_Id() As Long
		Get
			Return _Eco_Venta_Id
		End Get
		Set(ByVal Value As Long)
			_Eco_Venta_Id = Value
		End Set
	End Property
	Public Property Suc_Id_eCommerce() As Integer
		Get
			Return _Suc_Id_eCommerce
		End Get
		Set(ByVal Value As Integer)
			_Suc_Id_eCommerce = Value
		End Set
	End Property
	Public Property Tipo_Entrega() As String
		Get
			Return _Tipo_Entrega
		End Get
		Set(ByVal Value As String)
			_Tipo_Entrega = Value
		End Set
	End Property
	Public Property Tarjeta_Valida() As Boolean
		Get
			Return _Tarjeta_Valida
		End Get
		Set(ByVal Value As Boolean)
			_Tarjeta_Valida = Value
		End Set
	End Property
	''' <summary>
	''' Reads and writes _Clase, the same storage callers can reach directly through the public
	''' field.
	''' </summary>
	Public Property Clase() As Integer
		Get
			Return _Clase
		End Get
		Set(ByVal Value As Integer)
			_Clase = Value
		End Set
	End Property
	''' <summary>
	''' A duration held as a Date, not a TimeSpan; since Initialize never assigns it, a new instance
	''' returns 0001-01-01 00:00:00 here until a caller sets it.
	''' </summary>
	Public Property Duracion() As Date
		Get
			Return _Duracion
		End Get
		Set(ByVal Value As Date)
			_Duracion = Value
		End Set
	End Property
	Public Property Disponible() As Date
		Get
			Return _Disponible
		End Get
		Set(ByVal Value As Date)
			_Disponible = Value
		End Set
	End Property
	''' <summary>
	''' A separate flag: setting Disponible does not update it, and Initialize resets neither.
	''' </summary>
	Public Property Disponible_Positivo() As Boolean
		Get
			Return _Disponible_Positivo
		End Get
		Set(ByVal Value As Boolean)
			_Disponible_Positivo = Value
		End Set
	End Property
	Public Property Estatus_Suborden() As String
		Get
			Return _Estatus_Suborden
		End Get
		Set(ByVal Value As String)
			_Estatus_Suborden = Value
		End Set
	End Property
	Public Property claseTraj() As String
		Get
			Return _claseTraj
		End Get
		Set(ByVal Value As String)
			_claseTraj = Value
		End Set
	End Property
	''' <summary>
	''' Unlike the other text properties, this returns "NO" rather than an empty string after
	''' Initialize.
	''' </summary>
	Public Property Apoyo() As String
		Get
			Return _Apoyo
		End Get
		Set(ByVal Value As String)
			_Apoyo = Value
		End Set
	End Property
	Public Property Latitud() As Decimal
		Get
			Return _Latitud
		End Get
		Set(ByVal Value As Decimal)
			_Latitud = Value
		End Set
	End Property
	Public Property Longitud() As Decimal
		Get
			Return _Longitud
		End Get
		Set(ByVal Value As Decimal)
			_Longitud = Value
		End Set
	End Property
	Public Property PesoTotal() As Decimal
		Get
			Return _PesoTotal
		End Get
		Set(ByVal Value As Decimal)
			_PesoTotal = Value
		End Set
	End Property
	Public Property CubicajeTotal() As Decimal
		Get
			Return _CubicajeTotal
		End Get
		Set(ByVal Value As Decimal)
			_CubicajeTotal = Value
		End Set
	End Property
	Public Property TipoVehiculo() As String
		Get
			Return _TipoVehiculo
		End Get
		Set(ByVal Value As String)
			_TipoVehiculo = Value
		End Set
	End Property
	Public Property Telefono() As String
		Get
			Return _Telefono
		End Get
		Set(ByVal Value As String)
			_Telefono = Value
		End Set
	End Property
	Public Property EstatusNombre() As String
		Get
			Return _EstatusNombre
		End Get
		Set(ByVal Value As String)
			_EstatusNombre = Value
		End Set
	End Property
	Public Property Suc_NombreFact() As String
		Get
			Return _Suc_NombreFact
		End Get
		Set(ByVal Value As String)
			_Suc_NombreFact = Value
		End Set
	End Property
	Public Property Repartidor_Nombre() As String
		Get
			Return _Repartidor_Nombre
		End Get
		Set(ByVal Value As String)
			_Repartidor_Nombre = Value
		End Set
	End Property
	''' <summary>
	''' The TimeSpan properties are declared in a different order from their fields, but each reads
	''' and writes only its own backing field.
	''' </summary>
	Public Property Tiempo_Cambio_Orden() As TimeSpan
		Get
			Return _Tiempo_Cambio_Orden
		End Get
		Set(ByVal Value As TimeSpan)
			_Tiempo_Cambio_Orden = Value
		End Set
	End Property
	Public Property Tiempo_Despacho() As TimeSpan
		Get
			Return _Tiempo_Despacho
		End Get
		Set(ByVal Value As TimeSpan)
			_Tiempo_Despacho = Value
		End Set
	End Property
	Public Property Tiempo_Orden() As TimeSpan
		Get
			Return _Tiempo_Orden
		End Get
		Set(ByVal Value As TimeSpan)
			_Tiempo_Orden = Value
		End Set
	End Property
	Public Property Tiempo_Maximo_Orden() As TimeSpan
		Get
			Return _Tiempo_Maximo_Orden
		End Get
		Set(ByVal Value As TimeSpan)
			_Tiempo_Maximo_Orden = Value
		End Set
	End Property
	Public Property Tiempo_Maximo_Despacho() As TimeSpan
		Get
			Return _Tiempo_Maximo_Despacho
		End Get
		Set(ByVal Value As TimeSpan)
			_Tiempo_Maximo_Despacho = Value
		End Set
	End Property
	Public Property Tiempo_Cambio_Despacho() As TimeSpan
		Get
			Return _Tiempo_Cambio_Despacho
		End Get
		Set(ByVal Value As TimeSpan)
			_Tiempo_Cambio_Despacho = Value
		End Set
	End Property
	Public Property Tiempo_Factura() As TimeSpan
		Get
			Return _Tiempo_Factura
		End Get
		Set(ByVal Value As TimeSpan)
			_Tiempo_Factura = Value
		End Set
	End Property
	Public Property Tiempo_Maximo_Factura() As TimeSpan
		Get
			Return _Tiempo_Maximo_Factura
		End Get
		Set(ByVal Value As TimeSpan)
			_Tiempo_Maximo_Factura = Value
		End Set
	End Property
	Public Property Tiempo_Cambio_Factura() As TimeSpan
		Get
			Return _Tiempo_Cambio_Factura
		End Get
		Set(ByVal Value As TimeSpan)
			_Tiempo_Cambio_Factura = Value
		End Set
	End Property
	Public Property Tiempo_Ruta() As TimeSpan
		Get
			Return _Tiempo_Ruta
		End Get
		Set(ByVal Value As TimeSpan)
			_Tiempo_Ruta = Value
		End Set
	End Property
	Public Property Tiempo_Maximo_Ruta() As TimeSpan
		Get
			Return _Tiempo_Maximo_Ruta
		End Get
		Set(ByVal Value As TimeSpan)
			_Tiempo_Maximo_Ruta = Value
		End Set
	End Property
	Public Property Tiempo_Cambio_Ruta() As TimeSpan
		Get
			Return _Tiempo_Cambio_Ruta
		End Get
		Set(ByVal Value As TimeSpan)
			_Tiempo_Cambio_Ruta = Value
		End Set
	End Property
	Public Property Tiempo_Retraso() As TimeSpan
		Get
			Return _Tiempo_Retraso
		End Get
		Set(ByVal Value As TimeSpan)
			_Tiempo_Retraso = Value
		End Set
	End Property
	Public Property Tiempo_Estimado() As TimeSpan
		Get
			Return _Tiempo_Estimado
		End Get
		Set(ByVal Value As TimeSpan)
			_Tiempo_Estimado = Value
		End Set
	End Property
	Public Property Tipo_Trancurrido() As Double
		Get
			Return _Tipo_Trancurrido
		End Get
		Set(ByVal Value As Double)
			_Tipo_Trancurrido = Value
		End Set
	End Property
	Public Property Correo() As String
		Get
			Return _Correo
		End Get
		Set(ByVal Value As String)
			_Correo = Value
		End Set
	End Property
	Public Property Liquidada() As Boolean
		Get
			Return _Liquidada
		End Get
		Set(ByVal Value As Boolean)
			_Liquidada = Value
		End Set
	End Property
	''' <summary>
	''' An Integer, while Usuario_Registro, Usuario_Borrado and Usuario_Modificado are Strings, so a
	''' reset leaves it at 0 rather than an empty string.
	''' </summary>
	Public Property Usuario_Liquida() As Integer
		Get
			Return _Usuario_Liquida
		End Get
		Set(ByVal Value As Integer)
			_Usuario_Liquida = Value
		End Set
	End Property
	Public Property Fec_Liquidada() As Date
		Get
			Return _Fec_Liquidada
		End Get
		Set(ByVal Value As Date)
			_Fec_Liquidada = Value
		End Set
	End Property
	''' <summary>
	''' Resets the record in place by assigning fields one after another; it returns nothing, so
	''' every caller holding a reference to this object sees the new values. Running it twice gives
	''' the same defaults except for the TimeSpan fields, which take the time of day of the later
	''' call.
	''' </summary>
	Public Sub Initialize()
		_Emp_Id = 0
		_CC_Id = 0
		_Orden_Id = 0
		_Ubicacion_Id = ""
		_Cliente_Id = 0
		_Zona_Id = 0
		_Repartidor_Id = 0
		_Estatus_id = ""
		' Visual Basic converts this string literal to a Date implicitly, which compiles only with
		' Option Strict Off and runs on each call using the current culture's date rules; the
		' year-first form 1900/01/01 gives 1 January 1900 at midnight.
		_Inicio_Registro = "1900/01/01"
		_Fin_Registro = "1900/01/01"
		_Fec_Activar = "1900/01/01"
		_Fec_Despacho = "1900/01/01"
		_Fec_Factura = "1900/01/01"
		_Fec_Ruta = "1900/01/01"
		_Fec_Borrado = "1900/01/01"
		_Fec_Terminada = "1900/01/01"
		_Fec_Pospuesto = "1900/01/01"
		_Fec_Modificado = "1900/01/01"
		_Usuario_Registro = ""
		_Usuario_Borrado = ""
		_Usuario_Modificado = ""
		' The # suffix makes the literal a Double, matching the Double amount fields.
		_Total = 0.0#
		_Num_SubOrdenes = 0
		_Suc_Factura = 0
		_Req_Factura = False
		_MonederoTarj_id = ""
		_Observaciones = ""
		_Reparto = 0
		_Fec_Ruta_Prom = "1900/01/01"
		_CF_Id = 0
		_CF_Tarjeta_Id = ""
		_Redondeo = 0.0#
		_Cambio_Efectivo = 0.0#
		_Descuento_Total = 0.0#
		_Descuento_Exento = 0.0#
		_Descuento_Gravado = 0.0#
		_Porc_Desc_Global = 0.0#
		_TipoDoc = 0
		_Cliente = ""
		_Nota_Encabezado = ""
		_Nota_Pie = ""
		_Ubicacion_Nombre = ""
		_Nivel1_Nombre = ""
		_Nivel2_Nombre = ""
		_Nivel3_Nombre = ""
		_Nivel4_Nombre = ""
		_Ubicacion_Referencia = ""
		_Ubicacion_Direccion = ""
		_Ubicacion_Localidad = ""
		_Ubicacion_Num_Localidad = ""
		_Color_Nombre = ""
		_Ubicacion_Lado = ""
		_Ecommerce = False
		_Fec_Imprime = "1900/01/01"
		_Identificacion_Id = ""
		_Orden_SubDoc_Id = 0
		_Eco_Venta_Id = 0
		_Suc_Id_eCommerce = 0
		_Tipo_Entrega = ""
		_Tarjeta_Valida = False
		_Clase = 0
		_claseTraj = ""
		' _Apoyo is the only text field given a non-empty default.
		_Apoyo = "NO"
		' The Integer literal 0 widens to Decimal exactly, so these four start at 0 with no
		' conversion loss.
		_Latitud = 0
		_Longitud = 0
		_PesoTotal = 0
		_CubicajeTotal = 0
		_TipoVehiculo = ""
		_Telefono = ""
		_EstatusNombre = ""
		_Suc_NombreFact = ""
		_Repartidor_Nombre = ""
		' Each timer gets the current local time of day, so these spans are built from the clock at
		' reset time, not set to zero.
		_Tiempo_Maximo_Orden = Now.TimeOfDay
		_Tiempo_Cambio_Orden = Now.TimeOfDay
		_Tiempo_Orden = Now.TimeOfDay

		' Same time of day as the order spans above, and each call reads the clock again.
		_Tiempo_Despacho = Now.TimeOfDay
		_Tiempo_Maximo_Despacho = Now.TimeOfDay
		_Tiempo_Cambio_Despacho = Now.TimeOfDay

		' Invoice timers follow the same rule as the order and dispatch ones: a reset run at 16:45
		' leaves each near 16:45:00, differing only by the ticks between calls.
		_Tiempo_Factura = Now.TimeOfDay
		_Tiempo_Maximo_Factura = Now.TimeOfDay
		_Tiempo_Cambio_Factura = Now.TimeOfDay

		_Tiempo_Ruta = Now.TimeOfDay
		_Tiempo_Maximo_Ruta = Now.TimeOfDay
		_Tiempo_Cambio_Ruta = Now.TimeOfDay
		' Retraso and Estimado also start from the clock, not from TimeSpan.Zero, so right after a
		' reset neither reads as an empty span.
		_Tiempo_Retraso = Now.TimeOfDay
		_Tiempo_Estimado = Now.TimeOfDay
		' Reset to plain zero, unlike the clock-based timers just above.
		_Tipo_Trancurrido = 0
		_Correo = ""
		' The settlement flag, user and date are reset together here, so after Initialize they
		' agree (False, 0 and 1900/01/01) even though their setters do not link them.
		_Liquidada = False
		_Usuario_Liquida = 0
		_Fec_Liquidada = "1900/01/01"
	End Sub
End Class
End Namespace
