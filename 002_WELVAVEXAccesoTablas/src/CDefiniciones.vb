Imports System.Data.SqlClient
Imports WELVAVEX.AccesoDatos


Namespace WELVAVEX.AccesoTablas

Public Enum EReciboTipo
    Cliente
    Cuenta
    Vendedor
End Enum

Public Enum EEstado_Orden
    PENDIENTES
    RUTA
    TERMINADAS
    ' Other names part 019 (Express, TExp_Orden_Monitor) uses.
    Totales = PENDIENTES
    En_Ruta = RUTA
End Enum

Public Enum EReciboFormaPago
    Efectivo
    Cheque
    Transferencia
    Tarjeta
End Enum

Public Enum EReciboDetalleTipoDocumento
    ''' <summary>
    ''' Explicit value, unlike the other receipt codes, so it stays 13 whatever members are added.
    ''' </summary>
    Factura = 13
End Enum

''' <summary>
''' The first four members have the same names and values, 0 to 3, as EReciboFormaPago.
''' </summary>
Public Enum EReciboCuentasContables
    Efectivo
    Cheque
    Transferencia
    Tarjeta
    CuentaBancariaDeposito
    Comision
    Retension
    ''' <summary>The general ledger account, looked up like Efectivo (part 006 TDeposito.DameCuenta).</summary>
    CTACONTABLE
    ' Other names the callers use for the members above.
    CUENTABANCARIA = CuentaBancariaDeposito
    Banco_Deposito = CuentaBancariaDeposito
    Tarjeta_Comision = Comision
    Tarjeta_Retencion = Retension
End Enum

Public Enum EstadoIncidencia
    Ingreso
    Salida
    ' Other names part 011 (TIncidencia) uses: an open record (entry without exit) and a closed one.
    Activo = Ingreso
    Inactivo = Salida
End Enum

Public Enum EmailFormat
    Html
    Text
End Enum

Public Enum TSubTipoConsecutivo
    TC
    FC
    CF
    ND
    NC
    AN
    ' The counters part 011 reads by member name (TCaja.Obtener_Factura_Numero compares the
    ' text with ToString), so each is a member of its own and not another name of the codes above.
    Ticket = 6
    CreditoFiscal = 7
    Devolucion = 8
    Nota = 9
    Anulacion = 10
End Enum

'07/10/2014
Public Enum TTipoCalculoPrecio
    Precio_Fijo
    Costo_Desc_PP
    Costo_Desc
    Costo
End Enum

'Tipos de parametros para llenar objetos sin reflection (aún)
Public Enum TParam
    ''' <summary>
    ''' Values run from 0 by position, so inserting a member shifts every later value.
    ''' </summary>
    Codigo
    Nombre
    Empresa
    Sucursal
    EmpresaSucursal
    Tipo_Suma_Resta
    Tipo_Traslado
    Tipo_Costo
    Tipo_Suma
    Tipo_Resta
    Ninguno
    AcceptCheques
    TipoElemento
    Estado
    Cliente
    Ruta
    CEDI
    SubPedido
    Comision
    Activo
    Frecuente
    Impreso
    Preparado
    Local
    Exterior
    Articulo
    Tecnico
    CadenayNombre
    Recurso
    Casa
    Categoria
    SubCategoria
    Cadena
    Rol
    Autorizador
    PorProveedor
    TipoCliente
    TipoClienteyNombre
    IdyNombre
    IdyCadena = 59
    NombreExacto = 39
    CodigoExacto
    ''' <summary>A date-range filter (FechaDesde to FechaHasta).</summary>
    Fecha = 41
    ' Filters the part 011 catalogues test that stand for no member above (values follow on from 41).
    NumeroCertificado = 42
    Nombre_Estado = 43
    Cliente_Nombre_Activo_Cadenas = 44
    Nombre_Carne = 45
    Rep_Convenio = 46
    Filtro25 = 47
    Marca = 48
    PalabraClave = 49
    TipoMovVentas = 50
    TipoMovIngresoOrden = 51
    Full = 52
    Reducido = 53
    Tipo_Unidad = 54
    DiferentesDe = 55
    ''' <summary>Part 025 TPedido.Asignar_Preparador: assigns the preparer without building the picking list.</summary>
    RepMat = 56
    ' Other names the part 011 catalogues use for the members above.
    PorId = Codigo
    ByID = Codigo
    _Id = Codigo
    _Codigo = Codigo
    pId = Codigo
    ParamId = Codigo
    param_Codigo = Codigo
    Filter_Id = Codigo
    Campo_Id = Codigo
    ClaveId = Codigo
    Clave = Codigo
    ClavePrimaria = Codigo
    ClaveInt = Codigo
    Key = Codigo
    Id_String = Codigo
    Identificador = Codigo
    Identificacion = Codigo
    FiltroCodigo = Codigo
    Fil_Cod = Codigo
    iTarjetaCodigo = Codigo
    Tarj_Id = Codigo
    Indice = Codigo
    NumericValue = Codigo
    Numerico = Codigo
    CodigoPrincipal = Codigo
    Referencia = Codigo
    parAnyo = Codigo
    Articulo_Id = Codigo
    Empresa_Id = Codigo
    ParamFiltro = Codigo
    PorNombre = Nombre
    ByNombre = Nombre
    _Nombre = Nombre
    pNombre = Nombre
    ParamNombre = Nombre
    param_nombre = Nombre
    parNombre = Nombre
    Filter_Nombre = Nombre
    CampoNombre = Nombre
    FiltroNombre = Nombre
    NombreFiltro = Nombre
    Fil_Nom_Cod = Nombre
    iTarjetaNombre = Nombre
    Name = Nombre
    Descripcion = Nombre
    Description = Nombre
    Filtro = Nombre
    Objeto = Nombre
    Articulo_Nombre = Nombre
    Empresa_Nombre = Nombre
    TextSecuence = Nombre
    NombreSubDocumentoTipoCosecutivo = Nombre
    CodigoNombre = IdyNombre
    NombreConID = IdyNombre
    ID_Nombre = IdyNombre
    PorNombreEnMayuscula = IdyNombre
    NombreCodigo = IdyNombre
    Filter_ConvenioPorNombre = IdyNombre
    ProductoId = IdyNombre
    Consulta = IdyNombre
    Cliente_Activo = Activo
    CboVNV_Filtro = Activo
    Activas = Activo
    Acepta_Cheque = AcceptCheques
    Cadenas = Cadena
    Cadena_Nombre = CadenayNombre
    ClienteFrecuente = Frecuente
    Cliente_Tipo = TipoCliente
    Cliente_Tipo_Activo_Nombre = TipoClienteyNombre
    ClaveForanea = Sucursal
    TextSecuenceNomArticulo = Articulo
    Cod_Autorizador = Autorizador
    ParamTipo = Empresa
    Todos = Ninguno
    SubCategoria2 = SubCategoria
    SubCategoria4 = SubCategoria
    ByEmpByProv = PorProveedor
    ProveedorAgencia = PorProveedor
    TipoMovIngresos = Tipo_Suma
    TipoMovEgresos = Tipo_Resta
    TipoMovTraslado = Tipo_Traslado
    Id = Codigo
    Numero = Codigo
    Valor = Nombre
    ConFiltro = Nombre
    FullName = Nombre
    Recurso_Permitido = Recurso
    ' Other names part 018 (Ecommerce) uses.
    FilterName = Nombre
    FilterCodigo = Codigo
    PorDescripcion = Nombre
    PorCodigo = Codigo
    ' The text filter of part 021 (Tipo_Identificacion_FE).
    [String] = Nombre
    ' Other names part 025 (Inventario) uses.
    Activos = Activo
    None = Ninguno
    Pedido = Codigo
    ' Other names part 019 (Express) uses.
    ByNombres = Nombre
    FiltrarId = Codigo
    FiltrarNombre = Nombre
    ' Part 020: search by vehicle plate number.
    NumeroPlaca = 57
    ' Other names part 020 uses.
    FACTURA = Codigo
    TEXT = Nombre
    No = Codigo
    Si = Nombre
    Id_Tipo_Unidad = Tipo_Unidad
    ' Part 012 (TDistribucion.Cargar_Boletas): the local slips, entered from the supplier's manual cash invoice.
    T_Factura_Contado_Manual = Local
    ' Part 007 (WCFHandheld): the catalogue lists with no filter beyond company, branch or CEDI.
    EnteroI = Ninguno
    ''' <summary>Part 023 (TBitacoraInterfaz): the CEDI log entries of one document reference.</summary>
    Documento_Referencia = 58
    ' Other names part 015 (TInterfazCedi) uses for it.
    CEFA_ENTREGA = Documento_Referencia
    BITACORA_CEDI = Documento_Referencia
    ITF_SELTAVEX = Documento_Referencia
    Combo = Documento_Referencia
    Estado_Registro = Documento_Referencia
    Sucursales = Documento_Referencia
    Filtro_Tabla_Fuente = Documento_Referencia
    FiltroDocumento = Documento_Referencia
End Enum

''' <summary>Record state as part 015 (TInterfazCedi) passes it to filters and updates.</summary>
Public Enum TEstado
    Activo = 1
    Preparado = 2
End Enum

Public Enum Estados
    Activo = TEstado.Activo
End Enum

''' <summary>Mov_Tipo_Ajuste values; 3 is the transfer part 025 (TMovimiento) checks for.</summary>
Public Enum ListTipoAjuste
    Traslados = 3
End Enum


Public Enum TTipoAnalisisCajas
    Activas_Abiertas_Offline
    Activas_Cerradas
    Activas_Abiertas_Online
    Inactivas
    ''' <summary>Active registers still open whose last heartbeat is at or past the timeout.</summary>
    CajasOfflineZCortePendiente = 4
    ' Other names part 011 uses for the members above.
    CajasOfflinePOSAbierto = Activas_Abiertas_Offline
    CajasOfflineZCorteListo = Activas_Cerradas
    CajasInactivas = Inactivas
End Enum

Public Enum TTMes
    ''' <summary>
    ''' Ninguno takes 0, so each month's value equals its month number, e.g. Marzo = 3.
    ''' </summary>
    Ninguno
    Enero
    Febrero
    Marzo
    Abril
    Mayo
    Junio
    Julio
    Agosto
    Septiembre
    Octubre
    Noviembre
    Diciembre
End Enum

Public Enum OrigenDescuento As Integer
    ''' <summary>
    ''' 0 is also the default of an unset field of this type.
    ''' </summary>
    No_Tipificado = 0

    Programas_Descuento = 1 'Java compatibility reserved.

    Descuento_Linea = 2 'Desc_v_Linea, master + detalle, IMPORTANTE! Java usa +2, Descuentos Lugares.
    Descuento_Documento = 3 'Desc_DV_Doc, master + detalle, IMPORTANTE! Java usa +2, Descuentos Lugares.
    Descuento_Cliente = 4 'DescuentoVenta_Cliente, master + detalle.
    Descuento_PromocionCupon = 5
    Descuento_Laboratorio = 6
    Descuento_Venta_Bajo_Costo = 7
    Descuento_Lealtad = 8 'Desc_v_Lealtad, solamente master, detalle a nivel de Cliente - Cadena - MarcaItem - si se integra WELVAVEX.Polizas.
    ' Part 020: discounts of an external product's category, client, department or provider, and
    ' the insurer's discount.
    ProductoExterno = 9
    DescAseguradora = 10
    ' Other names part 020 uses.
    Cliente = Descuento_Cliente
End Enum

Public Enum TFacturaClase
    Normal = 0
    Servicio = 1
    ''' <summary>
    ''' Values 2 and 3 have no member.
    ''' </summary>
    DescLaboratorio = 4
End Enum

Public Enum TCampoCustomTables
    ''' <summary>
    ''' Starting at 1 leaves 0, the default value, without a member.
    ''' </summary>
    Articulo = 1
    Cliente
    Proveedor
End Enum

Public Enum TFormatoPais
    CostaRica
    ElSalvador
    Guatemala
    Honduras
    Nicaragua
    ' The names part 012 (TDespacho) reads the company's Formato_Pais by, and the formats it adds.
    CostaRica_Formato = CostaRica
    PaisSV = ElSalvador
    Panama_Formato = 5
    Colombia_Formato = 6
    PaisOtro = 7
End Enum

End Namespace
