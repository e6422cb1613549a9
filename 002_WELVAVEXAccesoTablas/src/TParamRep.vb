' Collects the parameters of one report in a single object, with each public property reading and
' writing one private instance field. Only TipoSugerido converts, turning text into its Integer
' field and back again. A caller creates the object with New, which fills in defaults after the
' field initializers have run, and then assigns just the filters it needs. No property reads or
' changes another, so assignments can happen in any order and give the same final state. Nothing
' is Shared, so each instance carries its own filters.
Imports WELVAVEX.AccesoTablas

Namespace WELVAVEX.AccesoTablas
''' <summary>
''' Filter values for one report run. List-style filters are plain strings, and nothing here parses
''' or validates them or checks them against each other. Defaults come from two places: field
''' initializers and the constructor body. Members set in neither start as Nothing for strings, 0
''' for numbers and False for flags. A caller reading a string filter it never set must therefore
''' handle Nothing as well as "".
''' </summary>
Public Class TParamRep
    ''' <summary>
    ''' Not set by any initializer or by New, so CategoriaNiveles returns Nothing until assigned.
    ''' </summary>
    Private _CategoriaNiveles As String
    ''' <summary>
    ''' The getter returns the stored value without trimming it or turning Nothing into "". In VB,
    ''' comparing a Nothing value with = "" gives True, but calling a method such as Length or Split
    ''' on it throws NullReferenceException.
    ''' </summary>
    Public Property CategoriaNiveles() As String
        Get
            Return _CategoriaNiveles
        End Get
        Set(ByVal value As String)
            _CategoriaNiveles = value
        End Set
    End Property
#Region "Variables de Clase"
    ''' <summary>
    ''' Exposed as Precio_Seleccionado. It has no initializer and is not set in New, so it starts at
    ''' 0.
    ''' </summary>
    Private _PrecioSeleccionado As Integer
    ''' <summary>
    ''' Any Integer is stored as given, negatives included, and nothing limits it to a particular
    ''' set of values.
    ''' </summary>
    Public Property Precio_Seleccionado() As Integer
        Get
            Return _PrecioSeleccionado
        End Get
        Set(ByVal value As Integer)
            _PrecioSeleccionado = value
        End Set
    End Property

    ''' <summary>
    ''' The fields given initializers from here down are not set again in New. Changing one of these
    ''' defaults means editing it here, not in the constructor.
    ''' </summary>
    Private _Talleres As String = ""
    ''' <summary>
    ''' Integer bounds run from -2147483648 to 2147483647. They are kept apart from the Clientes
    ''' list string, and nothing here makes the range and the list agree.
    ''' </summary>
    Private _Cliente_Inicial As Integer = 0
    Private _Cliente_Final As Integer = 0

    ''' <summary>
    ''' Starts True, unlike the other flags, which start False. EsArticuloId exposes it.
    ''' </summary>
    Private _EsId As Boolean = True
    ''' <summary>
    ''' Starts as "" rather than Nothing, so string methods such as Trim or Length can be called on
    ''' it before any assignment.
    ''' </summary>
    Private _ArticuloIdNombre As String = ""


    ''' <summary>
    ''' Report type used when the caller never sets Tipo.
    ''' </summary>
    Private _Tipo As TTipoReporte = TTipoReporte.Fact_CorteVentas
    ''' <summary>
    ''' A single Integer, while the list-style filters around it hold text. An untouched instance
    ''' carries an Empresa of 0.
    ''' </summary>
    Private _Empresa As Integer = 0
    ''' <summary>
    ''' Sucursales is text, separate from the Integer Sucursal declared further down, and setting
    ''' one does not touch the other.
    ''' </summary>
    Private _Sucursales As String = ""
    ''' <summary>
    ''' No initializer here, but New assigns "" to it, so a fresh instance reads Servicios as ""
    ''' rather than Nothing.
    ''' </summary>
    Private _Servicios As String
    Private _Lista_Precios As String = ""
    Private _Documentos As String = ""
    Private _Vendedores As String = ""
    Private _Usuarios As String = ""
    ''' <summary>
    ''' Now is read at construction and includes the time of day. Both dates therefore carry the
    ''' instant the object was made, not midnight. Fecha_Fin is read after Fecha_Inicio and can be a
    ''' few ticks later. A caller that wants whole days must set both.
    ''' </summary>
    Private _Fecha_Inicio As Date = Now
    ''' <summary>
    ''' Date is an immutable value type, so methods such as AddDays return a new value. The stored
    ''' end date changes only when Fecha_Fin itself is assigned.
    ''' </summary>
    Private _Fecha_Fin As Date = Now
    Private _Descuentos As String = ""
    Private _Promociones As String = ""
    Private _Reporte_Nombre As String = ""
    ''' <summary>
    ''' This field stays Nothing until assigned, as do the other strings declared without an
    ''' initializer and not named in New: Repartidores, Departamentos, Centros_Compra, Estado,
    ''' Proveedores, Periodo, TipoArticulos, Tarjeta, Nombre_Empresa, Resumen, the apartado state
    ''' and bounds, Subcategorias and BodegasID.
    ''' </summary>
    Private _Bodegas As String
    Private _Repartidores As String
    ''' <summary>
    ''' Neither _Articulos nor _Clientes has an initializer, but New sets both to "". They therefore
    ''' read "" on a fresh instance even though they sit among fields that stay Nothing.
    ''' </summary>
    Private _Articulos As String
    ''' <summary>
    ''' _TodosArticulos and _TodosClientes are flags kept beside the Articulos and Clientes lists.
    ''' Nothing here clears a list when its flag is set, or clears the flag when a list is filled,
    ''' so a reader has to check both.
    ''' </summary>
    Private _TodosArticulos As Boolean
    Private _Clientes As String
    Private _TodosClientes As Boolean
    ''' <summary>
    ''' Starts False both by type default and by the explicit assignment in New.
    ''' </summary>
    Private _Detallado As Boolean
    Private _Casas As String
    Private _Categorias As String
    Private _Departamentos As String
    Private _TiposMovimientos As String
    Private _Centros_Compra As String
    ''' <summary>
    ''' Not set in New, so it starts False by type default.
    ''' </summary>
    Private _EsEntrada As Boolean
    Private _Estado As String
    Private _Proveedores As String
    ''' <summary>
    ''' Long bounds, while Lista_Minimo and Lista_Maximo are Integer. Nothing here keeps the minimum
    ''' at or below the maximum.
    ''' </summary>
    Private _Valor_Minimo As Long
    ''' <summary>
    ''' Both bounds start at 0, so an instance whose caller never sets them carries the range 0 to
    ''' 0.
    ''' </summary>
    Private _Valor_Maximo As Long
    ''' <summary>
    ''' _Sucursal and _Bodega are single Integers, separate from the text fields Sucursales, Bodegas
    ''' and BodegasID. Each of the five is read and written on its own.
    ''' </summary>
    Private _Sucursal As Integer
    Private _Bodega As Integer
    ''' <summary>
    ''' Not set in New, so it starts False.
    ''' </summary>
    Private _Centralizado As Boolean
    Private _TiposCliente As String
    Private _Marcas As String
    ''' <summary>
    ''' New sets this to 0, the same as its type default, so an unset TopArticulos cannot be told
    ''' apart from an explicit 0.
    ''' </summary>
    Private _TopArticulos As Integer
    Private _MejoresXVenta As Boolean
    Private _Rotaciones As String
    Private _Tipo_Promocion As Integer
    Private _Comisiones As String
    ''' <summary>
    ''' _NumeroComision, _Numero_Ano and _Numero_Mes are not set in New and start at 0. Nothing
    ''' keeps the month within 1 to 12 or the year positive.
    ''' </summary>
    Private _NumeroComision As Integer
    Private _Numero_Ano As Integer
    Private _Numero_Mes As Integer
    Private _Cadenas As String
    ''' <summary>
    ''' An Integer, so it cannot hold a fractional quantity; New sets it to 0.
    ''' </summary>
    Private _Cantidad_Existencia As Integer
    ''' <summary>
    ''' Stored as Integer but exposed as String through TipoSugerido.
    ''' </summary>
    Private _TipoSugerido As Integer
    Private _CamposCustomPredefinidos As String
    Private _Usuario As Integer
    ''' <summary>
    ''' Integer bounds, unlike the Long Valor_Minimo and Valor_Maximo. A Long copied into either
    ''' must fit the Integer range, or the narrowing conversion throws OverflowException.
    ''' </summary>
    Private _Lista_Minimo As Integer
    Private _Lista_Maximo As Integer
    Private _CEDI As Integer
    Private _Pedido As Integer
    Private _SubPedido As Integer
    Private _MinutosXLinea As Integer
    ''' <summary>
    ''' Plain Integers that New sets to 0. No check keeps them within a day or keeps the start
    ''' before the end.
    ''' </summary>
    Private _Hora_Inicio As Integer
    Private _Hora_Fin As Integer
    ''' <summary>
    ''' _Modulo_id, _Menu_Id and _Opcion_id are independent Integers, all 0 after New, and nothing
    ''' here checks them against each other.
    ''' </summary>
    Private _Modulo_id As Integer
    Private _Menu_Id As Integer
    Private _Opcion_id As Integer
    Private _Ver_Articulos_Fuera_Catalogo As Boolean 'Lista de etiquetado
    Private _Zonas As String
    Private _Precios As String
    Private _CF As String
    Private _CF_Sorteos As String
    ''' <summary>
    ''' New sets this field and the four Integers below it to 0, and _EquivalenciaDsc to "".
    ''' </summary>
    Private _FaltanteSobrante As Integer 'Reportes de Tablas
    Private _TipoMedida As Integer 'Reportes de Tablas
    Private _UnidadMedida As Integer 'Reportes de Tablas
    Private _EquivalenciaMedida As Integer 'Reportes de Tablas
    ''' <summary>
    ''' An Integer, so a fractional factor such as 0.5 cannot be stored here.
    ''' </summary>
    Private _Factor As Integer 'Reportes de Tablas
    Private _EquivalenciaDsc As String 'Reportes de Tablas 
    ''' <summary>
    ''' Not set in New, so it starts at 0, and the property stores any Integer it is given.
    ''' </summary>
    Private _Orden As Integer 'Reportes que muestran información agrupada. Esta es para mostrar "Agrupado" o "Ordenado" para que correspondan
    ''' <summary>
    ''' Not set in New, so it starts at 0 by type default.
    ''' </summary>
    Private _CallCenter As Integer 'Reporte Cartera Pre 
    ''' <summary>
    ''' Text, separate from the Integer Numero_Ano and Numero_Mes, and nothing keeps them consistent
    ''' with each other.
    ''' </summary>
    Private _Periodo As String
    Private _Cajeros As String
    Private _EstadoGuiaTransportista As String
    ''' <summary>
    ''' New sets _Camion and _Ruta to 0, their type default, so the explicit assignments change
    ''' nothing.
    ''' </summary>
    Private _Camion As Integer
    Private _Ruta As Integer
    Private _TipoArticulos As String
    ''' <summary>
    ''' _TiposDocumentosAConta is text and _AsociadoAConta a 16-bit number. New sets them to "" and
    ''' 0.
    ''' </summary>
    Private _TiposDocumentosAConta As String
    ''' <summary>
    ''' Int16 holds only -32768 to 32767. An Integer passed to AsociadoAConta must first be narrowed
    ''' to that range by the caller.
    ''' </summary>
    Private _AsociadoAConta As Int16
    ''' <summary>
    ''' An Integer separate from _TipoSugerido, with no conversion between them. It is not set in
    ''' New and starts at 0.
    ''' </summary>
    Private _Numero_Sugerido As Integer

    ''' <summary>
    ''' New sets this to 0, which matches its type default.
    ''' </summary>
    Private _Evento_Id As Integer 'Reporte Diferencias
    Private _Tarjeta As String
    ''' <summary>
    ''' _Monedero is not set in New and starts at 0, while _Top just below is set to 0 in New.
    ''' </summary>
    Private _Monedero As Integer
    Private _Top As Integer
    Private _Nombre_Empresa As String
    ''' <summary>
    ''' A Double, so it can hold fractions, negatives, infinities and NaN. Nothing here limits it to
    ''' a percentage range.
    ''' </summary>
    Private _Porcentaje_Variacion As Double
    ''' <summary>
    ''' New sets this to False, matching its type default.
    ''' </summary>
    Private _Costo_x_Sucursal As Boolean


    Private _Resumen As String
    Private _EstadosApartado As String
    ''' <summary>
    ''' These bounds are kept as text, not numbers, unlike Valor_Minimo and Valor_Maximo. No
    ''' conversion happens in this class.
    ''' </summary>
    Private _Valor_Minimo_Apartado As String
    Private _Valor_Maximo_Apartado As String
    ''' <summary>
    ''' A Double like _Porcentaje_Variacion. New sets it to 0.0, and nothing bounds it.
    ''' </summary>
    Private _PorcVentas As Double
    ''' <summary>
    ''' An Integer that New sets to 0. Negative values are stored as given.
    ''' </summary>
    Private _DiasAntiguedad As Integer
    Private _Subcategorias As String
    Private _EstadosMovimientosInv As String
    Private _TiposMovimientosInv As String
    ''' <summary>
    ''' New sets _Impuestos, _TiposMovimientosInv and _EstadosMovimientosInv to "", so these read ""
    ''' rather than Nothing on a fresh instance.
    ''' </summary>
    Private _Impuestos As String
    Private _BodegasID As String
    ''' <summary>
    ''' An Integer, not a Boolean, so values other than 0 and 1 are stored as given; New sets it to
    ''' 0.
    ''' </summary>
    Private _Excentos As Integer

    ''' <summary>
    ''' After New, _AutorizadorServicioExterno is 0 and _TipoServicioExterno is String.Empty.
    ''' </summary>
    Private _AutorizadorServicioExterno As Integer
    Private _TipoServicioExterno As String

    ''' <summary>
    ''' After New, _Cadena is 0 and _SinCadena is String.Empty.
    ''' </summary>
    Private _Cadena As Integer
    Private _SinCadena As String

    ''' <summary>
    ''' New sets this to "" as its last assignment.
    ''' </summary>
    Private _Bancos As String

#End Region

#Region "Propiedades"

    ''' <summary>
    ''' Every property from here on, except TipoSugerido, is a direct read and write of its backing
    ''' field. None has validation, change notification or side effects.
    ''' </summary>
    Public Property Talleres() As String
        Get
            Return _Talleres
        End Get
        Set(ByVal value As String)
            _Talleres = value
        End Set
    End Property

    ''' <summary>
    ''' Backs _Cliente_Inicial. Together with Clientes_Final it forms a range that nothing here
    ''' orders, so Inicial can exceed Final. Both default to 0.
    ''' </summary>
    Public Property Clientes_Inicial() As Integer
        Get
            Return _Cliente_Inicial
        End Get
        Set(ByVal value As Integer)
            _Cliente_Inicial = value
        End Set
    End Property

    Public Property Clientes_Final() As Integer
        Get
            Return _Cliente_Final
        End Get
        Set(ByVal value As Integer)
            _Cliente_Final = value
        End Set
    End Property

    ''' <summary>
    ''' Backs _EsId, which defaults to True.
    ''' </summary>
    Public Property EsArticuloId() As Boolean
        Get
            Return _EsId
        End Get
        Set(ByVal value As Boolean)
            _EsId = value
        End Set
    End Property

    Public Property ArticuloIdNombre() As String
        Get
            Return _ArticuloIdNombre
        End Get
        Set(ByVal value As String)
            _ArticuloIdNombre = value
        End Set
    End Property


    Public Property Empresa() As Integer
        Get
            Return _Empresa
        End Get
        Set(ByVal value As Integer)
            _Empresa = value
        End Set
    End Property

    ''' <summary>
    ''' Separate from Precios and from the Integer Precio_Seleccionado; setting one leaves the
    ''' others as they were.
    ''' </summary>
    Public Property Lista_Precios() As String
        Get
            Return _Lista_Precios
        End Get
        Set(ByVal value As String)
            _Lista_Precios = value
        End Set
    End Property

    Public Property Sucursales() As String
        Get
            Return _Sucursales
        End Get
        Set(ByVal value As String)
            _Sucursales = value
        End Set
    End Property

    Public Property Servicios() As String
        Get
            Return _Servicios
        End Get
        Set(ByVal value As String)
            _Servicios = value
        End Set
    End Property

    Public Property Bodegas() As String
        Get
            Return _Bodegas
        End Get
        Set(ByVal value As String)
            _Bodegas = value
        End Set
    End Property
    Public Property Repartidores() As String
        Get
            Return _Repartidores
        End Get
        Set(ByVal value As String)
            _Repartidores = value
        End Set
    End Property

    Public Property Articulos() As String
        Get
            Return _Articulos
        End Get
        Set(ByVal value As String)
            _Articulos = value
        End Set
    End Property
    Public Property TodosArticulos() As Boolean
        Get
            Return _TodosArticulos
        End Get
        Set(ByVal value As Boolean)
            _TodosArticulos = value
        End Set
    End Property

    Public Property Clientes() As String
        Get
            Return _Clientes
        End Get
        Set(ByVal value As String)
            _Clientes = value
        End Set
    End Property
    Public Property TodosClientes() As Boolean
        Get
            Return _TodosClientes
        End Get
        Set(ByVal value As Boolean)
            _TodosClientes = value
        End Set
    End Property
    Public Property Documentos() As String
        Get
            Return _Documentos
        End Get
        Set(ByVal value As String)
            _Documentos = value
        End Set
    End Property

    Public Property Vendedores() As String
        Get
            Return _Vendedores
        End Get
        Set(ByVal value As String)
            _Vendedores = value
        End Set
    End Property

    Public Property Usuarios() As String
        Get
            Return _Usuarios
        End Get
        Set(ByVal value As String)
            _Usuarios = value
        End Set
    End Property

    ''' <summary>
    ''' Nothing here keeps Fecha_Inicio at or before Fecha_Fin.
    ''' </summary>
    Public Property Fecha_Inicio() As Date
        Get
            Return _Fecha_Inicio
        End Get
        Set(ByVal value As Date)
            _Fecha_Inicio = value
        End Set
    End Property

    ''' <summary>
    ''' The setter keeps the time of day exactly as given. Nothing here moves a date to the start or
    ''' end of a day.
    ''' </summary>
    Public Property Fecha_Fin() As Date
        Get
            Return _Fecha_Fin
        End Get
        Set(ByVal value As Date)
            _Fecha_Fin = value
        End Set
    End Property

    ''' <summary>
    ''' The setter stores the value without checking it against the members TTipoReporte defines.
    ''' </summary>
    Public Property Tipo() As TTipoReporte
        Get
            Return _Tipo
        End Get
        Set(ByVal value As TTipoReporte)
            _Tipo = value
        End Set
    End Property

    Public Property Descuentos() As String
        Get
            Return _Descuentos
        End Get
        Set(ByVal value As String)
            _Descuentos = value
        End Set
    End Property
    ''' <summary>
    ''' An Integer, not an enumeration like Tipo, so any number is accepted.
    ''' </summary>
    Public Property Tipo_Promocion() As Integer
        Get
            Return _Tipo_Promocion
        End Get
        Set(ByVal value As Integer)
            _Tipo_Promocion = value
        End Set
    End Property
    Public Property Promociones() As String
        Get
            Return _Promociones
        End Get
        Set(ByVal value As String)
            _Promociones = value
        End Set
    End Property

    ''' <summary>
    ''' Starts as "" from its initializer, and nothing here ties it to Tipo.
    ''' </summary>
    Public Property Reporte_Nombre() As String
        Get
            Return _Reporte_Nombre
        End Get
        Set(ByVal value As String)
            _Reporte_Nombre = value
        End Set
    End Property

    Public Property Detallado() As Boolean
        Get
            Return _Detallado
        End Get
        Set(ByVal value As Boolean)
            _Detallado = value
        End Set
    End Property

    Public Property Comisiones() As String
        Get
            Return _Comisiones
        End Get
        Set(ByVal value As String)
            _Comisiones = value
        End Set
    End Property

    Public Property Casas() As String
        Get
            Return _Casas
        End Get
        Set(ByVal value As String)
            _Casas = value
        End Set
    End Property

    Public Property Categorias() As String
        Get
            Return _Categorias
        End Get
        Set(ByVal value As String)
            _Categorias = value
        End Set
    End Property

    Public Property Departamentos() As String
        Get
            Return _Departamentos
        End Get
        Set(ByVal value As String)
            _Departamentos = value
        End Set
    End Property

    Public Property TiposMovimientos() As String
        Get
            Return _TiposMovimientos
        End Get
        Set(ByVal value As String)
            _TiposMovimientos = value
        End Set
    End Property

    Public Property Centros_Compra() As String
        Get
            Return _Centros_Compra
        End Get
        Set(ByVal value As String)
            _Centros_Compra = value
        End Set
    End Property

    Public Property EsEntrada() As Boolean
        Get
            Return _EsEntrada
        End Get
        Set(ByVal value As Boolean)
            _EsEntrada = value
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


    Public Property Proveedores() As String
        Get
            Return _Proveedores
        End Get
        Set(ByVal value As String)
            _Proveedores = value
        End Set
    End Property

    ''' <summary>
    ''' The setter takes a Long, so an Integer argument widens to it without loss.
    ''' </summary>
    Public Property Valor_Minimo() As Long
        Get
            Return _Valor_Minimo
        End Get
        Set(ByVal value As Long)
            _Valor_Minimo = value
        End Set
    End Property

    Public Property Valor_Maximo() As Long
        Get
            Return _Valor_Maximo
        End Get
        Set(ByVal value As Long)
            _Valor_Maximo = value
        End Set
    End Property

    Public Property Sucursal() As Integer
        Get
            Return _Sucursal
        End Get
        Set(ByVal value As Integer)
            _Sucursal = value
        End Set
    End Property

    Public Property Bodega() As Integer
        Get
            Return _Bodega
        End Get
        Set(ByVal value As Integer)
            _Bodega = value
        End Set
    End Property

    Public Property Centralizado() As Boolean
        Get
            Return _Centralizado
        End Get
        Set(ByVal value As Boolean)
            _Centralizado = value
        End Set
    End Property

    ''' <summary>
    ''' Backs _TiposCliente, whose name differs from the property's.
    ''' </summary>
    Public Property TiposDeCliente() As String
        Get
            Return _TiposCliente
        End Get
        Set(ByVal value As String)
            _TiposCliente = value
        End Set
    End Property

    Public Property Marcas() As String
        Get
            Return _Marcas
        End Get
        Set(ByVal value As String)
            _Marcas = value
        End Set
    End Property

    ''' <summary>
    ''' Kept apart from Top; each holds its own value.
    ''' </summary>
    Public Property TopArticulos() As Integer
        Get
            Return _TopArticulos
        End Get
        Set(ByVal value As Integer)
            _TopArticulos = value
        End Set
    End Property

    Public Property MejoresXVenta() As Boolean
        Get
            Return _MejoresXVenta
        End Get
        Set(ByVal value As Boolean)
            _MejoresXVenta = value
        End Set
    End Property

    Public Property Rotaciones() As String
        Get
            Return _Rotaciones
        End Get
        Set(ByVal value As String)
            _Rotaciones = value
        End Set
    End Property

    ''' <summary>
    ''' Text view of the Integer _TipoSugerido, so a fresh instance reads back "0". The setter uses
    ''' CInt, parsing with the current culture. Non-numeric text, "" included, throws
    ''' InvalidCastException. Fractional text is rounded to even, e.g. 2.5 becomes 2 and 3.5 becomes
    ''' 4. Leading zeros do not survive the round trip, e.g. "07" reads back as "7".
    ''' </summary>
    Public Property TipoSugerido() As String
        Get
            ' CStr writes the stored Integer back as digits, so a stored -5 reads back as "-5".
            Return CStr(_TipoSugerido)
        End Get
        Set(ByVal value As String)
            ' CInt turns Nothing into 0 instead of throwing. Text beyond the Integer range, such
            ' as "3000000000", throws OverflowException before the assignment, so _TipoSugerido
            ' keeps its earlier value.
            _TipoSugerido = CInt(value)
        End Set
    End Property


    Public Property CamposCustomPredefinidos() As String
        Get
            Return _CamposCustomPredefinidos
        End Get
        Set(ByVal value As String)
            _CamposCustomPredefinidos = value
        End Set
    End Property


    Public Property Lista_Minimo() As Integer
        Get
            Return _Lista_Minimo
        End Get
        Set(ByVal value As Integer)
            _Lista_Minimo = value
        End Set
    End Property

    Public Property Lista_Maximo() As Integer
        Get
            Return _Lista_Maximo
        End Get
        Set(ByVal value As Integer)
            _Lista_Maximo = value
        End Set
    End Property

    Public Property Numero_Ano() As Integer
        Get
            Return _Numero_Ano
        End Get
        Set(ByVal value As Integer)
            _Numero_Ano = value
        End Set
    End Property
    ''' <summary>
    ''' Kept apart from the Integer Cadena and from SinCadena.
    ''' </summary>
    Public Property Cadenas() As String
        Get
            Return _Cadenas
        End Get
        Set(ByVal value As String)
            _Cadenas = value
        End Set
    End Property

    Public Property Cantidad_Existencia() As Integer
        Get
            Return _Cantidad_Existencia
        End Get
        Set(ByVal value As Integer)
            _Cantidad_Existencia = value
        End Set
    End Property

    Public Property Numero_Mes() As Integer
        Get
            Return _Numero_Mes
        End Get
        Set(ByVal value As Integer)
            _Numero_Mes = value
        End Set
    End Property

    Public Property Numero_Comision() As Integer
        Get
            Return _NumeroComision
        End Get
        Set(ByVal value As Integer)
            _NumeroComision = value
        End Set
    End Property

    Public Property Numero_Sugerido() As Integer
        Get
            Return _Numero_Sugerido
        End Get
        Set(ByVal value As Integer)
            _Numero_Sugerido = value
        End Set
    End Property


    Public Property CEDI() As Integer
        Get
            Return _CEDI
        End Get
        Set(ByVal value As Integer)
            _CEDI = value
        End Set
    End Property

    Public Property Pedido() As Integer
        Get
            Return _Pedido
        End Get
        Set(ByVal value As Integer)
            _Pedido = value
        End Set
    End Property

    Public Property SubPedido() As Integer
        Get
            Return _SubPedido
        End Get
        Set(ByVal value As Integer)
            _SubPedido = value
        End Set
    End Property

    ''' <summary>
    ''' Reads 1 on a fresh instance because New assigns it. A 0 or negative value is stored with no
    ''' check.
    ''' </summary>
    Public Property MinutosXLinea() As Integer
        Get
            Return _MinutosXLinea
        End Get
        Set(ByVal value As Integer)
            _MinutosXLinea = value
        End Set
    End Property

    Public Property Hora_Inicio() As Integer
        Get
            Return _Hora_Inicio
        End Get
        Set(ByVal value As Integer)
            _Hora_Inicio = value
        End Set
    End Property

    Public Property Hora_Fin() As Integer
        Get
            Return _Hora_Fin
        End Get
        Set(ByVal value As Integer)
            _Hora_Fin = value
        End Set
    End Property

    ''' <summary>
    ''' Reads 1 on a fresh instance because New assigns it, so a test for 0 will not reveal that the
    ''' caller never set it.
    ''' </summary>
    Public Property Usuario() As Integer
        Get
            Return _Usuario
        End Get
        Set(ByVal value As Integer)
            _Usuario = value
        End Set
    End Property


    Public Property Modulo_id() As Integer
        Get
            Return _Modulo_id
        End Get
        Set(ByVal value As Integer)
            _Modulo_id = value
        End Set
    End Property

    Public Property Menu_Id() As Integer
        Get
            Return _Menu_Id
        End Get
        Set(ByVal value As Integer)
            _Menu_Id = value
        End Set
    End Property

    Public Property Opcion_id() As Integer
        Get
            Return _Opcion_id
        End Get
        Set(ByVal value As Integer)
            _Opcion_id = value
        End Set
    End Property

    'Lista de etiquetado
    Public Property Ver_Articulos_Fuera_Catalogo() As Boolean
        Get
            Return _Ver_Articulos_Fuera_Catalogo
        End Get
        Set(ByVal value As Boolean)
            _Ver_Articulos_Fuera_Catalogo = value
        End Set
    End Property

    Public Property Zonas() As String
        Get
            Return _Zonas
        End Get
        Set(ByVal value As String)
            _Zonas = value
        End Set
    End Property

    Public Property Precios() As String
        Get
            Return _Precios
        End Get
        Set(ByVal value As String)
            _Precios = value
        End Set
    End Property

    Public Property CF() As String
        Get
            Return _CF
        End Get
        Set(ByVal value As String)
            _CF = value
        End Set
    End Property

    Public Property CF_Sorteos() As String
        Get
            Return _CF_Sorteos
        End Get
        Set(ByVal value As String)
            _CF_Sorteos = value
        End Set
    End Property

    Public Property FaltanteSobrante() As Integer
        Get
            Return _FaltanteSobrante
        End Get
        Set(ByVal value As Integer)
            _FaltanteSobrante = value
        End Set
    End Property

    Public Property TipoMedida() As Integer
        Get
            Return _TipoMedida
        End Get
        Set(ByVal value As Integer)
            _TipoMedida = value
        End Set
    End Property
    Public Property UnidadMedida() As Integer
        Get
            Return _UnidadMedida
        End Get
        Set(ByVal value As Integer)
            _UnidadMedida = value
        End Set
    End Property
    ''' <summary>
    ''' Exposed as Equivalencia but backs _EquivalenciaMedida.
    ''' </summary>
    Public Property Equivalencia() As Integer
        Get
            Return _EquivalenciaMedida
        End Get
        Set(ByVal value As Integer)
            _EquivalenciaMedida = value
        End Set
    End Property


    Public Property Factor() As Integer
        Get
            Return _Factor
        End Get
        Set(ByVal value As Integer)
            _Factor = value
        End Set
    End Property


    Public Property EquivalenciaDsc() As String
        Get
            Return _EquivalenciaDsc
        End Get
        Set(ByVal value As String)
            _EquivalenciaDsc = value
        End Set
    End Property

    Public Property Orden() As Integer
        Get
            Return _Orden
        End Get
        Set(ByVal value As Integer)
            _Orden = value
        End Set
    End Property


    Public Property CallCenter() As Integer
        Get
            Return _CallCenter
        End Get
        Set(ByVal value As Integer)
            _CallCenter = value
        End Set
    End Property

    Public Property Periodo() As String
        Get
            Return _Periodo
        End Get
        Set(ByVal value As String)
            _Periodo = value
        End Set
    End Property

    Public Property Cajeros() As String
        Get
            Return _Cajeros
        End Get
        Set(ByVal value As String)
            _Cajeros = value
        End Set
    End Property

    Public Property EstadoGuiaTransportista() As String
        Get
            Return _EstadoGuiaTransportista
        End Get
        Set(ByVal value As String)
            _EstadoGuiaTransportista = value
        End Set
    End Property

    Public Property Top() As Integer
        Get
            Return _Top
        End Get
        Set(ByVal value As Integer)
            _Top = value
        End Set
    End Property

    Public Property Camion() As Integer
        Get
            Return _Camion
        End Get
        Set(ByVal value As Integer)
            _Camion = value
        End Set
    End Property

    Public Property Ruta() As Integer
        Get
            Return _Ruta
        End Get
        Set(ByVal value As Integer)
            _Ruta = value
        End Set
    End Property
    Public Property TipoArticulos() As String
        Get
            Return _TipoArticulos
        End Get
        Set(ByVal value As String)
            _TipoArticulos = value
        End Set
    End Property

    Public Property Tarjeta() As String
        Get
            Return _Tarjeta
        End Get
        Set(ByVal value As String)
            _Tarjeta = value
        End Set
    End Property

    Public Property TiposDocumentosAConta() As String
        Get
            Return _TiposDocumentosAConta
        End Get
        Set(ByVal value As String)
            _TiposDocumentosAConta = value
        End Set
    End Property

    ''' <summary>
    ''' Typed Int16 on both sides, so an Integer must be converted first. CShort, for example, gives
    ''' 300 for 300 but throws OverflowException for 40000.
    ''' </summary>
    Public Property AsociadoAConta() As Int16
        Get
            Return _AsociadoAConta
        End Get
        Set(ByVal value As Int16)
            _AsociadoAConta = value
        End Set
    End Property

    Public Property Evento_Id() As Integer
        Get
            Return _Evento_Id
        End Get
        Set(ByVal value As Integer)
            _Evento_Id = value
        End Set
    End Property

    Public Property Monedero() As Integer
        Get
            Return _Monedero
        End Get
        Set(ByVal value As Integer)
            _Monedero = value
        End Set
    End Property
    Public Property Nombre_Empresa() As String
        Get
            Return _Nombre_Empresa
        End Get
        Set(ByVal value As String)
            _Nombre_Empresa = value
        End Set
    End Property


    Public Property Resumen() As String
        Get
            Return _Resumen
        End Get
        Set(ByVal value As String)
            _Resumen = value
        End Set
    End Property
    ''' <summary>
    ''' Backs _EstadosApartado, whose name is singular.
    ''' </summary>
    Public Property EstadosApartados() As String
        Get
            Return _EstadosApartado
        End Get
        Set(ByVal value As String)
            _EstadosApartado = value
        End Set
    End Property
    ''' <summary>
    ''' As text, "100" sorts before "20". These bounds must therefore be converted to numbers before
    ''' any numeric comparison.
    ''' </summary>
    Public Property Valor_Minimo_Apartado() As String
        Get
            Return _Valor_Minimo_Apartado
        End Get
        Set(ByVal value As String)
            _Valor_Minimo_Apartado = value
        End Set
    End Property

    Public Property Valor_Maximo_Apartado() As String
        Get
            Return _Valor_Maximo_Apartado
        End Get
        Set(ByVal value As String)
            _Valor_Maximo_Apartado = value
        End Set
    End Property
    Public Property Impuestos() As String
        Get
            Return _Impuestos
        End Get
        Set(ByVal value As String)
            _Impuestos = value
        End Set
    End Property
    Public Property TiposMovimientosInv() As String
        Get
            Return _TiposMovimientosInv
        End Get
        Set(ByVal value As String)
            _TiposMovimientosInv = value
        End Set
    End Property
    Public Property Excentos() As Integer
        Get
            Return _Excentos
        End Get
        Set(ByVal value As Integer)
            _Excentos = value
        End Set
    End Property

    Public Property DiasAntiguedad() As Integer
        Get
            Return _DiasAntiguedad
        End Get
        Set(ByVal value As Integer)
            _DiasAntiguedad = value
        End Set
    End Property

    Public Property Subcategorias() As String
        Get
            Return _Subcategorias
        End Get
        Set(ByVal value As String)
            _Subcategorias = value
        End Set
    End Property

    Public Property EstadosMovimientosInv() As String
        Get
            Return _EstadosMovimientosInv
        End Get
        Set(ByVal value As String)
            _EstadosMovimientosInv = value
        End Set
    End Property
    Public Property PorcVentas() As Double
        Get
            Return _PorcVentas
        End Get
        Set(ByVal value As Double)
            _PorcVentas = value
        End Set
    End Property

    Public Property BodegasID() As String
        Get
            Return _BodegasID
        End Get
        Set(ByVal value As String)
            _BodegasID = value
        End Set
    End Property

    Public Property Porcentaje_Variacion() As Double
        Get
            Return _Porcentaje_Variacion
        End Get
        Set(ByVal value As Double)
            _Porcentaje_Variacion = value
        End Set
    End Property

    Public Property Costo_x_Sucursal() As Boolean
        Get
            Return _Costo_x_Sucursal
        End Get
        Set(ByVal value As Boolean)
            _Costo_x_Sucursal = value
        End Set
    End Property

    Public Property AutorizadorServicioExterno() As Integer
        Get
            Return _AutorizadorServicioExterno
        End Get
        Set(ByVal value As Integer)
            _AutorizadorServicioExterno = value
        End Set
    End Property

    Public Property TipoServicioExterno() As String
        Get
            Return _TipoServicioExterno
        End Get
        Set(ByVal value As String)
            _TipoServicioExterno = value
        End Set
    End Property

    Public Property Cadena() As Integer
        Get
            Return _Cadena
        End Get
        Set(ByVal value As Integer)
            _Cadena = value
        End Set
    End Property

    Public Property SinCadena() As String
        Get
            Return _SinCadena
        End Get
        Set(ByVal value As String)
            _SinCadena = value
        End Set
    End Property

    Public Property Bancos() As String
        Get
            Return _Bancos
        End Get
        Set(ByVal value As String)
            _Bancos = value
        End Set
    End Property

#End Region

    ''' <summary>
    ''' Runs after the field initializers, so any value set here wins. Members named in neither
    ''' place keep the type default.
    ''' </summary>
    Public Sub New()
        ' Assigning False, 0 or 0.0 matches each field's type default, so those lines leave the
        ' state unchanged. Only the "" strings and the two 1s differ from what an unset field
        ' would hold.
        _Detallado = False
        _TodosArticulos = False
        _Articulos = ""
        _TodosClientes = False
        _Clientes = ""
        _Casas = ""
        _Categorias = ""
        _TiposMovimientos = ""
        _TiposCliente = ""
        _Marcas = ""
        _TopArticulos = 0
        _MejoresXVenta = False
        _Rotaciones = ""
        ' Assigned directly, bypassing the TipoSugerido setter and its CInt conversion.
        _TipoSugerido = 0
        _Cantidad_Existencia = 0
        _Cadenas = ""
        _CamposCustomPredefinidos = ""
        ' Goes through the properties rather than the fields. The setters only assign, so the
        ' effect is the same.
        Lista_Minimo = 0
        Lista_Maximo = 0
        ' Assigned straight to the fields again, unlike the two Lista bounds just above, which go
        ' through their properties.
        _CEDI = 0
        _Pedido = 0
        _SubPedido = 0
        ' Defaults to 1, as _Usuario does below. These are the only numeric defaults in this
        ' constructor that are not 0.
        _MinutosXLinea = 1
        _Hora_Inicio = 0
        _Hora_Fin = 0
        _Usuario = 1
        _Modulo_id = 0
        _Menu_Id = 0
        _Opcion_id = 0
        _Ver_Articulos_Fuera_Catalogo = False
        _Zonas = ""
        _Precios = ""
        _CF = ""
        _CF_Sorteos = ""
        _FaltanteSobrante = 0
        _TipoMedida = 0
        _UnidadMedida = 0
        _EquivalenciaMedida = 0
        _Factor = 0
        _EquivalenciaDsc = ""
        _Cajeros = ""
        _EstadoGuiaTransportista = ""
        _Camion = 0
        _Ruta = 0
        _TiposDocumentosAConta = ""
        ' The Integer constant 0 fits in Int16, so VB accepts it without an explicit CShort.
        _AsociadoAConta = 0
        ' _Servicios has no initializer, so this line is what keeps Servicios from reading
        ' Nothing.
        _Servicios = ""
        _Evento_Id = 0
        _Top = 0
        _Impuestos = ""
        _Excentos = 0
        _DiasAntiguedad = 0
        ' 0.0 is a Double literal matching the field's type, and the field would hold the same
        ' value without this line.
        _PorcVentas = 0.0
        _TiposMovimientosInv = ""
        _EstadosMovimientosInv = ""
        _Porcentaje_Variacion = 0.0
        _Costo_x_Sucursal = False
        _AutorizadorServicioExterno = 0
        ' String.Empty and "" are the same value, so mixing them here changes nothing.
        _TipoServicioExterno = String.Empty
        _Cadena = 0
        _SinCadena = String.Empty
        _Bancos = ""
    End Sub

End Class
End Namespace
