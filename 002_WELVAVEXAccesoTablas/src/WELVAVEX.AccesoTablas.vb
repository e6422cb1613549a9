' Declares the shared enumerations that name the integer codes the program stores and compares:
' document types, report identifiers, payment forms, financial interfaces, branch kinds, movement
' classes, receipt kinds and version-check results. Every enum is a plain Integer-backed set of
' constants with no logic, and many members are second names for an earlier member's value, so two
' names can stand for one number. Stored values, integers cast back to an enum, and Select Case
' branches all work on the numbers, not the names. Renumbering a member, or inserting an
' unnumbered one before others that count on from it, changes what previously stored integers
' mean.
Namespace WELVAVEX.AccesoTablas
''' <summary>
''' Fallo is 0, which is the value a VersionEstado variable holds before anything assigns it, so a
''' result that was never set reads as a failure rather than as an accepted version.
''' </summary>
Public Enum VersionEstado
    Fallo = 0
    VersionNueva = 1
    VersionCorrecta = 2
    VersionDesactualizada = 3
    VersionIncorrecta = 4
    VersionDEMO = 5
    ''' <summary>
    ''' ModuloDemoExpirado is a second name for 5. In a Select Case that lists VersionDEMO before
    ''' ModuloDemoExpirado, only the first branch is reached. ToString or Enum.GetName on the value
    ''' 5 may return either name.
    ''' </summary>
    ModuloDemoExpirado = VersionDEMO
    ActualizarVersion = 6
    ObligatorioActualizarVersion = 7
    OperacionesPendientes = 8
End Enum

''' <summary>
''' Numbered 0 to 7 with no gaps, so Articulo (0) is what an unset discount type holds.
''' </summary>
Public Enum TipoDescuento
    Articulo = 0
    Categoria = 1
    Departamento = 2
    Proveedor = 3
    Cliente = 4
    Documento = 5
    TipoTarjeta = 6
    ' Part 020: a discount given as a percentage (the insurer's discount on an article).
    DescPorcentaje = 7
End Enum
''' <summary>
''' Uses the same numbers as Tipo_Pedido below, Sucursal 0 through Cliente 3, so converting a value
''' between the two enums with CInt or CType keeps its meaning. Only the third name differs:
''' Simplificado here, RegimenSimplificado there.
''' </summary>
Public Enum TTipo_Pedido
    Sucursal = 0
    Franquicia = 1
    Simplificado = 2
    Cliente = 3
End Enum
''' <summary>
''' Distinct document kinds run from 0 to 23, and many extra names share those numbers. Because
''' several names share one value, ToString or Enum.GetName on a stored number may return any of
''' them. Enum.GetNames also lists more names than there are distinct values, so code that builds a
''' list from the names sees some numbers several times.
''' </summary>
Public Enum TTipoDoc
    Ninguno = 0
    Factura_Contado = 1
    Apartado = 2
    Devolucion = 3
    Factura_Credito = 4
    Nota_Credito = 5
    Recibo = 6
    Canjear_Puntos = 7
    Anular_Apartado = 8
    Regalia = 9
    Recibo_Servicio = 10
    Dev_Recibo_Servicio = 11
    Recibo_Credito = 12
    ''' <summary>A receipt cancelled at the register (part 016 queues it under the cancellation close).</summary>
    Recibo_Anulado = 13
    ''' <summary>A spare-parts sale, listed together with Factura in the SAP invoice staging (part 006).</summary>
    Repuesto = 14
    ' Documents part 025 lists beside the invoice lines (register opening and close, workshop intake).
    Apertura_Caja = 15
    Cierre_Caja = 16
    Ingreso_Taller = 17
    ' Other names the callers use for the members above.
    ReciboCC = Recibo
    ReciboCAJ = Recibo
    ReciboANCAJ = Recibo_Anulado
    Factura = Factura_Contado
    Credito_Venta = Factura_Credito
    ' Names part 021 uses (a ticket cancelled by a return is the Devolucion document).
    FacturaContado = Factura_Contado
    FacturaCredito = Factura_Credito
    NotaCredito = Nota_Credito
    TiquetsCancelados = Devolucion
    ' Names part 025 uses.
    Contado = Factura_Contado
    Venta_Contado = Factura_Contado
    Credito = Factura_Credito
    ' Document types part 020 (Facturacion) uses that stand for no member above: a sale on a
    ' register ticket, a return to a final consumer, a tax-exempt invoice, an external
    ' delivery note, an electronic invoice issued in contingency, and a pre-sale.
    Ticket = 18
    FacturaDevolucionConsumidorFinal = 19
    Factura_Exenta = 20
    REMISION_EXTERNA = 21
    FacturaElectronica_Contingencia = 22
    Preventa = 23
    ' Other names part 020 uses for the members above.
    _FACTURA = Factura_Contado
    Facturas = Factura_Contado
    Facturas_Cash = Factura_Contado
    FACTURA_MOSTRADOR = Factura_Contado
    ''' <summary>
    ''' FacturaElectronica equals Factura_Contado (1), so a stored electronic invoice cannot be told
    ''' from a cash invoice by this value. FacturaElectronica_Contingencia keeps its own number, 22.
    ''' </summary>
    FacturaElectronica = Factura_Contado
    ''' <summary>
    ''' FACTURA_CAJA, Ticket_Facturacion and FacturaDePV are 18, the Ticket value, not 1. Although
    ''' their names mention an invoice, they do not compare equal to Factura or Factura_Contado.
    ''' </summary>
    FACTURA_CAJA = Ticket
    Ticket_Facturacion = Ticket
    FacturaDePV = Ticket
    _DEVOLUCION = Devolucion
    FacturaDevolucion = Devolucion
    Devolucion_Efectivo = Devolucion
    NotaDevolucion = Devolucion
    ''' <summary>
    ''' Devolucion_Mercancia and NotaCreditoFiscal take Nota_Credito's 5, not Devolucion's 3. A Case
    ''' Devolucion branch does not catch them.
    ''' </summary>
    Devolucion_Mercancia = Nota_Credito
    NotaCreditoFiscal = Nota_Credito
    _APARTADO = Apartado
    Tk_Apartado = Apartado
    ''' <summary>
    ''' Nota and Nota_Pedido are 2, so comparing either of them with Apartado or Tk_Apartado gives
    ''' True.
    ''' </summary>
    Nota = Apartado
    Nota_Pedido = Apartado
    Tk_Recibo = Recibo
    ' Name part 015 (TFacturacion) searches a client's payment of an outside service by.
    PAGO_CLIENTE = Recibo_Servicio
End Enum

''' <summary>
''' Prefactura here is 0, so an unassigned tipoFactura reads as a pre-invoice. It shares only its
''' name with Tipo_Pedido.Prefactura, which is 3.
''' </summary>
Public Enum tipoFactura
    Prefactura = 0
    Proforma = 1
End Enum

''' <summary>
''' Counting starts at 1, so ReinicioContrasena is 2 and Registro is 3. The value 0, which an unset
''' variable holds, matches no member.
''' </summary>
Public Enum TTipoEmail
    FormularioContacto = 1
    ReinicioContrasena
    Registro
End Enum

''' <summary>
''' No member has an explicit value, so each counts up from FAS at 0: SAP is 1, Ninguna is 4, SAP_DI
''' is 6 and QuickBooksOnline is 12. An unset variable is FAS, not Ninguna. Inserting a name
''' anywhere but the end shifts every later number and changes the meaning of stored values.
''' </summary>
Public Enum TTipoInterfaz
    FAS
    SAP
    JDE
    MANUAL
    Ninguna
    SAP_Interfaz
    SAP_DI
    Saint
    Sage
    GBO
    Movex
    SyspacBusiness
    QuickBooksOnline
    ' Financial interfaces part 025 (TDepositoRetiro) sends no deposits to.
    AxCapital
    Otros
    ' Financial interfaces part 020 (TFactura, TDevolucion) tests for.
    WeldaRel
    Automatica
    ' Financial interfaces part 015 (TCuentasXCobrar) chooses the receivables source by.
    ASIENTOS_ALEGRA
    ASIENTOS_CONTA_SISTEMA_N8
    SYSCOM_XML_JE
    SAP_BUSINESS_ONE
    SAP_SERVICE_LAYER
    SAP_HANA
    ' Accounting systems part 015 (TContabilidad) reads its catalogues from through 024's TCatalogoConta.
    SIIGO
    Contapyme
    ContaSimpleWeb
End Enum

''' <summary>
''' Mov_Tipo_Ajuste of an inventory movement (the numbers part 025's TTipoAjusteInventario holds):
''' 1 stock adjustment, 2 cost adjustment, 3 transfer, 4 production.
''' </summary>
Public Enum TTipoAjusteMov
    ''' <summary>
    ''' Numbering starts at 1, so an unset value (0) matches none of these movement types.
    ''' </summary>
    Inventario = 1
    Costo = 2
    Traslado = 3
    Produccion = 4
    ' Names part 020 uses: goods taken back into a warehouse or a dispatch received move as a
    ' transfer; goods taken out as a stock adjustment.
    Cambio = Traslado
    Ajuste_Despacho_Recibido = Traslado
    Salida = Inventario
End Enum

''' <summary>
''' Suma is set to 0 and the next three count on from it, so Resta is 1, Traslado 2 and Costo 3.
''' Normal resumes the explicit numbering at 4, directly after Costo.
''' </summary>
Public Enum Tipo_Mov_Clasificacion
    Suma = 0
    Resta
    Traslado
    Costo
    ' The classes the part 011 movement-type catalogue lists by (TTipoMovimiento.List).
    Normal = 4
    Orden = 5
    Venta = 6
    ' Other names the part 029 reports use: entries add to stock (0), exits and returns take from
    ' it (1), transfers (2); Ninguno is the class that neither adds nor takes (3).
    Tipo_Mov_Clasificacion_Entradas = Suma
    Tipo_Mov_Clasificacion_Salidas = Resta
    Tipo_Mov_Clasificacion_Traslados = Traslado
    Egreso = Resta
    Devolucion = Resta
    Ninguno = Costo
End Enum

''' <summary>
''' The four members are unnumbered, so they count 0 to 3: Sucursal 0, Franquicia 1,
''' RegimenSimplificado 2, Cliente 3.
''' </summary>
Public Enum Tipo_Pedido
    Sucursal
    Franquicia
    RegimenSimplificado
    Cliente
    ' The names part 012 (TDespacho) uses for a dispatch: a branch's normal order; a customer's
    ' order, invoiced from its pre-invoice; franchise and simplified-regime orders, invoiced by the
    ' CEDI against the branch's slip (Boleta_Local_Factura_CEDI).
    Normal = Sucursal
    Prefactura = Cliente
    FacturaCEDI = Franquicia
    BoletaFactura = Franquicia
    BoletaCEDI = RegimenSimplificado
    Pedido = RegimenSimplificado
End Enum

''' <summary>
''' Corporativa, Franquicia and Simplificado count 0, 1 and 2. The later kinds are numbered 3 to 7
''' explicitly, so the two halves join without a gap.
''' </summary>
Public Enum TTipo_Suc
    Corporativa = 0
    Franquicia
    Simplificado
    ' The kinds of branch part 011 lists by (TSucursal.List_x_Tipo, TImpuesto, TArticuloXSucursal).
    Administrativa = 3
    Operativa = 4
    CEDI = 5
    Cabina = 6
    Impresora = 7
    ' The names TSucursal.List_x_Tipo_Traslado uses for the same kinds.
    _Central = Administrativa
    _Cadena = Operativa
    _Punto = CEDI
End Enum

''' <summary>
''' Plans start at 1, so Cupones_Automaticos is 5; Ninguno (0) is no plan. TTipo_Tarjeta uses the same numbers for the matching
''' card kinds and adds TODAS at 0, which has no plan counterpart.
''' </summary>
Public Enum TTipoPlanMonedero
    Ninguno = 0
    Monedero = 1
    ''' <summary>
    ''' Converting by number maps each plan onto TTipo_Tarjeta: for example, Puntos (3) becomes
    ''' PUNTOS and Cupones_Automaticos (5) becomes CUPON_AUTOMATICO. Ninguno (0) converts to TODAS,
    ''' the all-cards value.
    ''' </summary>
    GiftCard
    Puntos
    Cupones
    Cupones_Automaticos
End Enum

Public Enum TTipo_Tarjeta
    TODAS = 0
    MONEDERO
    GIFTCARD
    PUNTOS
    CUPON
    CUPON_AUTOMATICO
    ' Names part 015 (TLealtad) uses: no card resolved yet, the e-wallet, the points card.
    Ninguno = TODAS
    MonederoElectronico = MONEDERO
    Tarjeta = PUNTOS
End Enum

''' <summary>
''' CostoPromedio (1) is the only member. An unset value (0) is not CostoPromedio, and
''' Enum.IsDefined returns False for it.
''' </summary>
Public Enum TipoCosteo
    CostoPromedio = 1
End Enum

''' <summary>
''' The values are 1, 3 and 4. Neither 2 nor 0 is a member, so Enum.IsDefined returns False for
''' both.
''' </summary>
Public Enum TipoCompra
    Compra = 1
    Nota_Debito = 3
    Devolucion = 4
End Enum

''' <summary>
''' Report identifiers are numbered explicitly. They run mostly from 0 to 242 in sequence, then in
''' scattered blocks up to 1002. Members are not in numeric order, so the next free number cannot be
''' read from the last line. Some numbers are left out, for example 270, 274, 277 and 279 to 281,
''' and Enum.IsDefined returns False for those.
''' </summary>
Public Enum TTipoReporte
    Fact_CorteVentas = 0
    Fact_VentasXHora = 1
    Fact_VentasXVendedor = 2
    Fact_VentasConDescuento = 3
    Inv_ArticulosComprometidos = 4
    Fact_ApartadosConSaldo = 5
    Fact_ApartadosVencidos = 6
    Fact_ApartadosAVencer = 7
    Fact_VentasXCategoria = 8
    Fact_VentasXSubcategoria = 9
    Fact_VentasXDepartamento = 10
    Fact_VentasXMarca = 11
    Fact_VentasXProveedor = 12
    Fact_VentasXArticulo = 13
    Fact_ClientesPuntos = 14
    Fact_ListaClientes = 15
    Fact_ClientesAtendidosXSucursal = 16
    Com_SugeridoXAmbos = 17
    Fact_CostoDeVentas = 18
    Com_SugeridoXSucursal = 19
    Com_SugeridoXProveedor = 20
    Inv_SaldosConPrecio = 21
    Inv_SaldosConCosto = 22
    Inv_SaldosXMinMax = 23
    Inv_ExistenciasNegativas = 24
    Inv_LocalizacionDeArticulos = 25
    Inv_Kardex = 26
    Inv_SaldosXCategoria = 27
    Inv_SaldosXDepartamento = 28
    Inv_SaldosXSubCategoria = 29
    Inv_SaldosXMarca = 30
    Inv_SaldosXCasa = 31
    Inv_Movimientos = 32
    Inv_MovimientosGenerales = 33
    Inv_Mov_Interbod_Pendiente_RE = 34
    Inv_Traslados = 35
    Inv_MovimientosXEstado = 36
    Com_ListaSugeridos = 37
    Fact_Encuesta = 38
    Com_SugeridosArticulos = 39
    Com_SugeridoXOrdenesGeneradas = 40
    Com_EfectividadProveedor = 41
    Com_SugeridoXSucursalYProveedor = 42
    Com_OrdenesYPedidosXSugerido = 43
    Fact_VentasXCajero = 44
    Inv_SaldosXBodega = 45
    Fact_Incidencias = 46
    Fact_VentasEstadisticas = 47
    Com_EfectividadArticulo = 48
    Fact_VentasXCategoriaEst = 49
    Fact_VentasXTicketsConDesc = 50
    Fact_ApartadosAbonos = 51
    Fact_ApartadosArticulos = 52
    Fact_UtilidadesXCategoriaEstad = 53
    Fact_UtilidadesXDeptoEstad = 54
    Fact_UtilidadesXMarcaEstad = 55
    Fact_UtilidadesXProveedorEstad = 56
    Fact_UtilidadesXArticuloEstad = 57
    Fact_UtilidadesXMejorArt = 58
    Fact_UtilidadesXSucursalEst = 59
    Fact_VentasXSucursalEst = 60
    Fact_VentasXSucursalRes = 61
    Fact_VentasXCajeroDev = 62
    Fact_VentasXDepartamentoDeta = 63
    Fact_VentasXDepartamentoGraf = 64
    Fact_VentasXCajeroDeta = 65
    Fact_VentasXExistenciaABC = 66
    Fact_VentasXProveedorDet = 67
    Fact_VentasXCajas = 68
    Fact_VentasXCajaSucursal = 69
    Fact_VentasXCajeroCierre = 70
    Fact_CierrexCaja = 71
    Fact_CierrexCajero = 72
    Fact_CierrexSucursal = 73
    Fact_RetiroxCaja = 74
    Fact_RetiroxCajero = 75
    Fact_RetiroxSucursal = 76
    Inv_SaldosConCostoDolar = 77
    Fact_VentasXSucursalDolarGraf = 78
    Fact_VentasXSucursalDolarResum = 79
    Inv_BoletaLocalCantEntrada = 80
    Inv_BoletaLocalCantFactura = 81
    Inv_OrdenLocalResumen = 82
    Inv_OrdenLocalDetalle = 83
    Fact_VentasXCampoCustosPredefinido = 84
    Fact_CorteVentasVendedor = 85
    Inv_CostoCadenaSucursal = 86
    Fact_ListaPrecios = 87
    Fact_ArticulosListaPrecios = 88
    Inv_BoletaExteriorResumen = 89
    Inv_BoletaExteriorDetalle = 90
    Inv_OrdenExteriorResumen = 91
    Inv_OrdenExteriorDetalle = 92
    Inv_BoletaCEDIResumen = 93
    Inv_BoletaCEDIDetalle = 94
    Com_PedidoCEDIResumen = 95
    Com_PedidoCEDIDetalle = 96
    Inv_Rutas = 97
    Inv_Doc_Guias = 98
    Fact_CierreDetalle = 99
    Inv_Fact_Para_Boleta = 100
    Fact_CierreResumen = 101
    Inv_Guias_Estado = 102
    Fact_Comision_Pago = 103
    Fact_CobroTarjetas = 104
    Inv_Asientos_Resumen = 105
    Inv_Desp_Rendimiento = 106
    Inv_Desp_PedXCliente = 107
    Inv_Desp_Rendimiento_Usuario = 108
    Inv_Desp_DetXEmp = 109
    Inv_Desp_RendDiaXEmp = 110
    Inv_Desp_RendMesXEmp = 111
    Inv_MovComprometidos = 112
    Inv_MovTransitos = 113
    Fact_Series = 114
    Inv_PedidoEsp_EstadosRE = 115
    Inv_PedidoEsp_EstadosDE = 116
    Fact_PrefactXUsuario = 117
    Inv_PedidoEsp_X_Prov = 118
    Inv_Articulos_Alm_Fiscal_x_ProvArt = 119
    Inv_Articulos_Alm_Fiscal_x_Art = 120
    Seg_Bitacora_General = 121
    Seg_Bitacora_x_Opcion = 122
    Fact_PV = 123
    Fact_Caja_Cierre_Diario = 124
    Inv_Producto_x_Reparar = 125
    Inv_Productos_Reparados_No_Entregados = 126
    Inv_Productos_Reparados_Entregados = 127
    Ant_Productos_x_Reparar = 128
    Ant_Productos_Reparados_No_Entregados = 129
    Costo_x_Reparacion = 130
    Desempeno_x_Tecnico = 131
    Fact_VentasXCliente = 132
    Fact_VentasXClienteDetallado = 133
    Inv_ArticulosXProveedor = 134
    Fact_VentasXZona = 135
    Fact_VentasXTipoCliente = 136
    Fact_VentasXClienteArticulo = 137
    Inv_Boletin_Precio = 138
    Inv_PorBodegaProveedor = 139
    Fact_Cierres_Pendientes = 140
    Fact_CierreDetalle_FormaPago = 141
    Exp_VentaCallCenter = 142
    Exp_AtencioRecepcionista = 143
    Exp_TiempoHora = 144
    Exp_PedidoZona = 145
    Exp_PedidoHora = 146
    Exp_PedidoPospuesto = 147
    Exp_artidorHora = 148
    Exp_ClienteFrecuente = 149
    Exp_ClientePedidoRealizado = 150
    Exp_CompraServicioDomicilio = 151
    Exp_CompraColonia = 152
    Exp_Pedido = 153
    Fact_Cierre_Z = 154
    Fact_MetasXSucursal = 155
    Fact_ClienteContacto = 156
    Incentivos_x_Vendedor = 157
    Deposito_Sucursal = 158
    Com_NivelSurtimiento = 159
    Fact_VentaSinExistencia = 160
    Fact_VentaDiarias = 161
    Com_OrdenAnulada = 162
    Fact_DevolucionExistencia = 163
    Fact_CF_Acciones_Otorgadas = 164
    Inv_Resumen_Mov = 165
    Inv_Fact_Proveedores = 166
    Fact_CierrexCajero_Faltantes = 167
    Fact_RetiroxCajero_Detallado = 168
    Fact_Ventas_x_Tarjeta_x_Caja = 169
    Fact_Ventas_x_Tarjeta_x_Cajero_x_Caja = 170
    Fact_Cierre_Retiro_Caja_Diversificado = 171
    Com_Demanda = 172
    Com_Pedido_Especiales = 173
    Inv_EquivalenciasMedidas = 174
    Fact_EquivalenciasMedidas = 175
    Exp_Observaciones = 176
    Fact_Ventas_Articulo_Cupon_Automatico = 177
    Inv_Desp_Guia_Transportista = 178
    Fact_Utilidad_X_Ruta = 179
    Dif_Cambio_Precio_Articulo = 180
    PreArticulo_X_Politica = 181
    PrePolitica_Articulo = 182
    PrePolitica_Modificada = 183
    PrePolitica_X_Articulo = 184
    PrePrecio_Politica_Asiganda = 185
    PrePrecio_Sin_Aplicar = 186
    Trazabilidad = 187
    Contable = 188
    Fact_VentasXSubcategoriaDetallado = 189
    Fact_CierreMensualInventario = 190
    Com_SugeridoDespachoProveedores = 191
    INV_ArticuloEnValePendiente = 192
    Fact_Venta_Servicio = 193
    Exp_Orden_Repartidor = 194
    Exp_Pago_Repartidor = 195
    Fact_Venta_Tipo_Servicio = 196
    Inv_Locales_Vrs_Dev = 197
    Evento = 198
    Valuacion_Inventario = 199
    Valuacion_InventarioResumen = 200
    Fact_Servicio_Externo_Venta_General = 201
    Fact_Servicio_Externo_Proveedor_Servicio = 202
    Mon_Estado_Cuenta = 203
    Mon_Tarjeta_Plan = 204
    Com_Comision_X_Vendedor = 205
    Fact_Venta_Top_Sucursal = 206
    Fact_Venta_Top_Empresa = 207
    Fact_Venta_Sucursal_Detallada = 208
    Inv_Ventas_Existencias = 209
    Fact_VentasPorVendedor = 210
    Inv_Mov_Ajustes_Produccion = 211
    Inv_Consumos_Ajuste_Produccion = 212
    Inv_Producciones_Compuestos = 213
    Inv_Variacion_Costos = 214
    Com_Distribucion_Compras_Centralizadas = 215
    Inv_EntradaCEDIConsolidado = 216
    Mon_Bitacora_Saldo = 217
    CF_Bitacora_Saldo = 218
    Fact_Venta_Observ_Custom = 219
    Fact_Pagos_Autorizador = 220
    Regalia_Traslados = 221
    Regalias_Pendientes = 222
    Comentarios_por_Movimientos = 223
    Devoluciones_con_Saldos = 224
    Bitacora_Precios = 225
    Exp_Orden_Recepcionista = 226
    Exp_Orden_x_Repartidor = 227
    Inv_Existencias_Categoria = 228
    Fact_Ventas_Por_Proveedor = 229
    Inv_Articulos_Sin_Movimiento = 230
    Inv_Articulos_Con_Descuento = 231
    Inv_MM_Mov_Estado = 232
    Inv_MM_Cierre_Mensual_Inventario = 233
    Inv_OrdenLocalBitacoraEnvio = 234
    Bitacora_Pedidos = 235
    VentasXVendedorXCliente = 236
    Fact_Ventas_Tipo_Impuesto = 237
    Fact_Ventas_Vendedor_Departamento = 238
    Fact_Servicios_Externos = 239
    Inv_Compra_Dirigida = 240
    Bitacora_AgenteWeb = 241
    INV_ValePendienteCliente = 242

    ''' <summary>
    ''' These seven members hold 243 to 249, the whole span between INV_ValePendienteCliente (242)
    ''' and Contable_Detallado (250), so none of those numbers is free.
    ''' </summary>
    Reporte_Estandar_Brinco_243 = 243
    Reporte_Estandar_Brinco_244 = 244
    Reporte_Estandar_Brinco_245 = 245
    Reporte_Estandar_Brinco_246 = 246
    Reporte_Estandar_Brinco_247 = 247
    Reporte_Estandar_Brinco_248 = 248
    Reporte_Estandar_Brinco_249 = 249

    Contable_Detallado = 250
    Inv_Existencia_CostoPactado = 251
    Valuacion_Inventario_CostoPactado = 252
    Inv_MovInventario_CostoPactado_Resumido = 253
    Inv_MovInventario_CostoPactado_Detallado = 254
    Fact_UtilidadDepto_CostoPactado = 255
    Fact_UtilidadesSucursal_CostoPactado = 256
    Fact_UtilidadesArticulo_CostoPactado = 257
    Fact_UtilidadesCategoria_CostoPactado = 258
    Fact_UtilidadesProveedor_CostoPactado = 259
    TF_Conteo = 260

    Fact_Devoluciones_Cierre = 261
    Inv_AuditoriaMovimientos = 262

    Fac_Ventas_Generales_Servicio_Externo = 263
    Fac_Ventas_Por_Tipo_Servicio_Externo = 264
    Fact_Conciliacion_Autorizador = 265
    Deposito_AjustesManuales = 266
    Deposito_RetiroSinDep = 267
    Deposito_DetalleDepyNC = 268
    AyudaD151 = 269

    Inv_Requisiciones = 271
    Fact_Recibos_Servicio_Externo = 272
    Fact_Transacciones_Pendientes_Servicio_Externo = 273

    Inv_Ajustes_Toma_Fisica = 275
    Com_Efectividad_CEDI = 276

    Fact_TransaccionesCierreAutorizador = 278

    Audit_Bitacora_Transacciones = 282
    Audit_Bitacora_Resoluciones = 283
    Estado_Consecutivos = 284
    ''' <summary>
    ''' Fact_Ventas_x_Laboratorios at 289 leaves 285 to 288 without a member, and the members that
    ''' follow jump to 394, 395 and 398.
    ''' </summary>
    Fact_Ventas_x_Laboratorios = 289
    Mon_Forma_Pago = 394
    Fact_Ventas_Sucursal_Tipo_Venta = 395
    Fact_Ventas_Descuento_Financiero = 398

    ''' <summary>
    ''' OrdenLocal_Resumido and EntradaMercaderia_Resumido use 1001 and 1002, the highest numbers
    ''' here. The members written after them drop back into the 397 to 414 range, so declaration
    ''' order says nothing about size.
    ''' </summary>
    OrdenLocal_Resumido = 1001
    EntradaMercaderia_Resumido = 1002

    ''' <summary>
    ''' Fact_Ventas_Categoria_Vendedor (397) fills the slot between 395 and 398. It sits out of
    ''' order, after the 1001 block.
    ''' </summary>
    Fact_Ventas_Categoria_Vendedor = 397
    Fact_Ventas_Categoria = 399
    Fact_Ventas_Categoria_Articulo = 400
    Fact_Ventas_Categoria_Domicilio = 401

    Fact_VentasMensualesDetallado = 402
    AccesoXUsuario = 406
    AccesoXRol = 407
    Reporte_Regalias = 403
    Reporte_Articulo_Sin_Venta = 404
    Reporte_Est_Ventas_Casa = 405
    Inv_Unidades_Compradas_Vendidas = 406


    Inv_Articulos_Con_Comprometidos = 408
    Inv_Articulos_Con_Transito = 409

    ''' <summary>
    ''' 483 lies far from the neighbouring 4xx members. VentasxImpuesto is the second name that
    ''' points at it.
    ''' </summary>
    Fact_VentasEstadistica_x_Impuestos = 483

    ''' <summary>
    ''' Holds 410, a number of its own, so it stays distinct from Inv_Articulos_Con_Transito once
    ''' stored, cast or compared.
    ''' </summary>
    Notas_Proveedor = 410

    ''' <summary>
    ''' 411 is left out between Notas_Proveedor (410) and Reporte_Regalias_Bodega (412).
    ''' </summary>
    Reporte_Regalias_Bodega = 412
    Reporte_Lotes_X_Vencer = 413
    Reporte_Call_Back_Lotes = 414

    ' Names part 015 (TReport.Generar_Reporte) uses for the members above.
    ApartadosAVencer = Fact_ApartadosAVencer
    ApartadosAbonos = Fact_ApartadosAbonos
    ApartadosArticulos = Fact_ApartadosArticulos
    ApartadosConSaldo = Fact_ApartadosConSaldo
    ApartadosVencidos = Fact_ApartadosVencidos
    ArticulosEnValePendiente = INV_ArticuloEnValePendiente
    ArticulosListadePrecios = Fact_ArticulosListaPrecios
    ArticulosSugeridos = Com_SugeridosArticulos
    ArticulosXProveedor = Inv_ArticulosXProveedor
    AtencionRecepcionista = Exp_AtencioRecepcionista
    BitacoraAgente = Bitacora_AgenteWeb
    BitacoraGeneral = Seg_Bitacora_General
    BitacoraPrecios = Bitacora_Precios
    BitacoraXOpcion = Seg_Bitacora_x_Opcion
    BoletaCEDIDetalle = Inv_BoletaCEDIDetalle
    BoletaCEDIResumen = Inv_BoletaCEDIResumen
    BoletaExteriorDetalle = Inv_BoletaExteriorDetalle
    BoletaExteriorResumen = Inv_BoletaExteriorResumen
    BoletaLocalCantEntrada = Inv_BoletaLocalCantEntrada
    BoletaLocalCantFactura = Inv_BoletaLocalCantFactura
    BoletinPrecios = Inv_Boletin_Precio
    CF_Acciones_Otorgadas = Fact_CF_Acciones_Otorgadas
    CierreDetalle = Fact_CierreDetalle
    CierreDetallexFP = Fact_CierreDetalle_FormaPago
    CierreDiario = Fact_Caja_Cierre_Diario
    CierreXCaja = Fact_CierrexCaja
    CierreXCajero = Fact_CierrexCajero
    CierreXCajero_FaltanteSobrante = Fact_CierrexCajero_Faltantes
    CierreXRetiroCaja = Fact_RetiroxCaja
    CierreXRetiroSucursal = Fact_RetiroxSucursal
    CierreXSucursal = Fact_CierrexSucursal
    CierresPendientes = Fact_Cierres_Pendientes
    CierresXRetiroCajero = Fact_RetiroxCajero
    CierresXRetiroCajero_Detallado = Fact_RetiroxCajero_Detallado
    ClienteFrecuente = Exp_ClienteFrecuente
    ClientePedidoRealizado = Exp_ClientePedidoRealizado
    ClientesAtendidosXSucursal = Fact_ClientesAtendidosXSucursal
    ClientesPuntos = Fact_ClientesPuntos
    CobroTarjetas = Fact_CobroTarjetas
    ComisionPagos = Fact_Comision_Pago
    Comision_Vendedor = Com_Comision_X_Vendedor
    CompraColonia = Exp_CompraColonia
    CompraServicioDomicilio = Exp_CompraServicioDomicilio
    CorteVentas = Fact_CorteVentas
    CorteVentasVendedor = Fact_CorteVentasVendedor
    CostoDeVentas = Fact_CostoDeVentas
    Demanda = Com_Demanda
    Dep_AjusteManual = Deposito_AjustesManuales
    Dep_ReporteDepositoNC = Deposito_DetalleDepyNC
    Dep_ReporteRetiroSinDep = Deposito_RetiroSinDep
    DepositosRetiro = Deposito_Sucursal
    DespachadoGuiaTran = Inv_Desp_Guia_Transportista
    DespachadosDetalle = Inv_Desp_DetXEmp
    DevolucionesconSaldos = Devoluciones_con_Saldos
    DistribucionCompraCentralizada = Com_Distribucion_Compras_Centralizadas
    EfectividadxArticulo = Com_EfectividadArticulo
    EfectividadxProveedor = Com_EfectividadProveedor
    ExitenciasXCategorias = Inv_Existencias_Categoria
    FactParaBoleta = Inv_Fact_Para_Boleta
    Fact_Equiv_Medidas = Fact_EquivalenciasMedidas
    Fact_PagosAutorizador = Fact_Pagos_Autorizador
    Fact_VentasXCuponAutomatico = Fact_Ventas_Articulo_Cupon_Automatico
    Guias = Inv_Doc_Guias
    GuiasEstado = Inv_Guias_Estado
    Incidencias = Fact_Incidencias
    InvContable = Contable
    Inv_ArtConComprometido = Inv_Articulos_Con_Comprometidos
    Inv_ArtConTransito = Inv_Articulos_Con_Transito
    Inv_ArticuloSinMovimiento = Inv_Articulos_Sin_Movimiento
    Inv_ArticulosAlmacenFiscal_x_Art = Inv_Articulos_Alm_Fiscal_x_Art
    Inv_ArticulosAlmacenFiscal_x_ProvArt = Inv_Articulos_Alm_Fiscal_x_ProvArt
    Inv_AsientoResumen = Inv_Asientos_Resumen
    Inv_BitacoraPedidos = Bitacora_Pedidos
    Inv_ComentariosMovimientos = Comentarios_por_Movimientos
    Inv_DespClientes = Inv_Desp_PedXCliente
    Inv_DespRend = Inv_Desp_Rendimiento
    Inv_DespRendUser = Inv_Desp_Rendimiento_Usuario
    Inv_DespRendXDia = Inv_Desp_RendDiaXEmp
    Inv_Desp_RendXMes = Inv_Desp_RendMesXEmp
    Inv_Equiv_Medidas = Inv_EquivalenciasMedidas
    Inv_MovimientosPendientes = Inv_Mov_Interbod_Pendiente_RE
    Inv_MovimientosTraslados = Inv_Movimientos
    Inv_MovimientosTrasladosEstado = Inv_MovimientosXEstado
    Inv_MovimientosXBodega = Inv_Traslados
    Inv_Regalias_Pendientes = Regalias_Pendientes
    Inv_Regalias_Traslados = Regalia_Traslados
    Inv_Res_Mov = Inv_Resumen_Mov
    ''' <summary>
    ''' Inv_SaldosConCostov2 is 22, the Inv_SaldosConCosto number, so the two names select the same
    ''' report.
    ''' </summary>
    Inv_SaldosConCostov2 = Inv_SaldosConCosto
    Inv_Trazabilidad = Trazabilidad
    Inv_VariacionCostos = Inv_Variacion_Costos
    Inv_VentasxTicketsConDesc = Fact_VentasXTicketsConDesc
    ListaClientes = Fact_ListaClientes
    ListadePrecios = Fact_ListaPrecios
    LocalxDevoluciones = Inv_Locales_Vrs_Dev
    MetasXSucursal = Fact_MetasXSucursal
    MovimientosComprometidos = Inv_MovComprometidos
    MovimientosTransitos = Inv_MovTransitos
    Observacion = Exp_Observaciones
    OrdenExteriorDetalle = Inv_OrdenExteriorDetalle
    OrdenExteriorResumen = Inv_OrdenExteriorResumen
    OrdenLocalDetalle = Inv_OrdenLocalDetalle
    OrdenLocalResumen = Inv_OrdenLocalResumen
    Orden_Repartidor = Exp_Orden_Repartidor
    OrdenesGeneradas = Com_SugeridoXOrdenesGeneradas
    Pago_Repartidor = Exp_Pago_Repartidor
    Pedido = Exp_Pedido
    PedidoDetalle = Com_PedidoCEDIDetalle
    PedidoPospuestos = Exp_PedidoPospuesto
    PedidoResumen = Com_PedidoCEDIResumen
    PedidosEspEstado = Inv_PedidoEsp_EstadosRE
    PedidosEspEstadoDE = Inv_PedidoEsp_EstadosDE
    PedidosEspXProveedor = Inv_PedidoEsp_X_Prov
    PedidosEspeciales = Com_Pedido_Especiales
    PedidosPorHora = Exp_PedidoHora
    PedidosPorZona = Exp_PedidoZona
    PorBodegaProveedor = Inv_PorBodegaProveedor
    PrefactXUsuario = Fact_PrefactXUsuario
    ProduccionXEmpleado = Fact_PV
    RegFact_ComisionXVend = Incentivos_x_Vendedor
    RegFact_VentaXTipoImpuesto = Fact_Ventas_Tipo_Impuesto
    RegFact_VentasMensualesDetallado = Fact_VentasMensualesDetallado
    RegINV_Regalias = Reporte_Regalias
    RepPrePrecioPoliticaAsignada = PrePrecio_Politica_Asiganda
    RepPre_ArticuloXPolitica = PreArticulo_X_Politica
    RepPre_DiferenciaPrecioArticulo = Dif_Cambio_Precio_Articulo
    RepPre_PoliticaArticulo = PrePolitica_Articulo
    RepPre_PoliticaModifica = PrePolitica_Modificada
    RepPre_PoliticaPrecio = PrePolitica_X_Articulo
    RepPre_PrecioSinAplicar = PrePrecio_Sin_Aplicar
    RepartidorHoras = Exp_artidorHora
    ''' <summary>
    ''' Reporte_EntradaMercaderia_Resumido and Reporte_OrdenLocal_Resumido take 1002 and 1001 from
    ''' the members they name.
    ''' </summary>
    Reporte_EntradaMercaderia_Resumido = EntradaMercaderia_Resumido
    Reporte_OrdenLocal_Resumido = OrdenLocal_Resumido
    Reporte_Vale_Pendiente_Cliente = INV_ValePendienteCliente
    Reporte_VentaCategoriaDomicilio = Fact_Ventas_Categoria_Domicilio
    Reporte_VentaCategoriaVendedor = Fact_Ventas_Categoria_Vendedor
    Reporte_VentaDepartamentoNivel = Fact_Ventas_Categoria
    Reporte_VentasPorArticulo = Fact_Ventas_Categoria_Articulo
    RetiroDiversificado = Fact_Cierre_Retiro_Caja_Diversificado
    Rutas = Inv_Rutas
    Series = Fact_Series
    Servicio_Externo_Proveedor_Servicio = Fact_Servicio_Externo_Proveedor_Servicio
    Servicio_Externo_Venta_General = Fact_Servicio_Externo_Venta_General
    SugeridoDespachoProveedores = Com_SugeridoDespachoProveedores
    TallerInventario = Inv_Producto_x_Reparar
    TiempoHora = Exp_TiempoHora
    TrabajosPendienteEntrega = Inv_Productos_Reparados_No_Entregados
    UtilidadXArticuloEst = Fact_UtilidadesXArticuloEstad
    UtilidadXCategoriaEst = Fact_UtilidadesXCategoriaEstad
    UtilidadXDeptoEst = Fact_UtilidadesXDeptoEstad
    UtilidadXMarcaEst = Fact_UtilidadesXMarcaEstad
    UtilidadXMejorArt = Fact_UtilidadesXMejorArt
    UtilidadXProveedorEst = Fact_UtilidadesXProveedorEstad
    UtilidadXRuta = Fact_Utilidad_X_Ruta
    Valuacion_Inventario_Resumen = Valuacion_InventarioResumen
    VentaCallCenter = Exp_VentaCallCenter
    VentaXTipoCliente = Fact_VentasXTipoCliente
    Venta_Servicio = Fact_Venta_Servicio
    Venta_Top_Empresa = Fact_Venta_Top_Empresa
    Venta_Top_Sucursal = Fact_Venta_Top_Sucursal
    VentasConDescuento = Fact_VentasConDescuento
    VentasPorProveedor = Fact_Ventas_Por_Proveedor
    VentasPorVendedor = Fact_VentasPorVendedor
    VentasXArticulo = Fact_VentasXArticulo
    VentasXCajaSucursal = Fact_VentasXCajaSucursal
    VentasXCajas = Fact_VentasXCajas
    VentasXCajero = Fact_VentasXCajero
    VentasXCajeroCierre = Fact_VentasXCajeroCierre
    VentasXCajeroDeta = Fact_VentasXCajeroDeta
    VentasXCajeroDev = Fact_VentasXCajeroDev
    VentasXCamposPersonalizados = Fact_VentasXCampoCustosPredefinido
    VentasXCategoria = Fact_VentasXCategoria
    VentasXCategoriaEst = Fact_VentasXCategoriaEst
    VentasXClienteArticulo = Fact_VentasXClienteArticulo
    VentasXDepartamento = Fact_VentasXDepartamento
    VentasXDepartamentoDeta = Fact_VentasXDepartamentoDeta
    VentasXDepartamentoGraf = Fact_VentasXDepartamentoGraf
    VentasXEncuesta = Fact_Encuesta
    VentasXExistenciaABC = Fact_VentasXExistenciaABC
    VentasXHora = Fact_VentasXHora
    VentasXMarca = Fact_VentasXMarca
    VentasXProveedor = Fact_VentasXProveedor
    VentasXProveedorDeta = Fact_VentasXProveedorDet
    VentasXSubcategoria = Fact_VentasXSubcategoria
    VentasXSucursalDetallado = Fact_Venta_Sucursal_Detallada
    VentasXSucursalResDia = Fact_VentasXSucursalRes
    VentasXSucursalResDiaDolar = Fact_VentasXSucursalDolarResum
    VentasXTipoServicio = Fact_Venta_Tipo_Servicio
    VentasXVendedor = Fact_VentasXVendedor
    VentasXVendedorClienteFact = VentasXVendedorXCliente
    VentasXZona = Fact_VentasXZona
    Ventas_Existencias = Inv_Ventas_Existencias
    VentasxImpuesto = Fact_VentasEstadistica_x_Impuestos
    VentasxSucursalEstGraf = Fact_VentasXSucursalEst
    VentasxSucursalEstGrafDolar = Fact_VentasXSucursalDolarGraf
    VentasxTarjetaCaja = Fact_Ventas_x_Tarjeta_x_Caja
    VentasxTarjetaCajero = Fact_Ventas_x_Tarjeta_x_Cajero_x_Caja
    ' Reports part 015 (TReport) builds that stand for no member above.
    Inv_ComprobanteExistencias = 415
    MetasDetallado = 416
    PresupuestoXFP = 417
    SugeridoAComprar = 418
    SugeridoAPedir = 419
    SugeridoParaTransferir = 420
    TallerIngresoCliente = 421
    UtilidadXPorNiveles = 422
    VentasXSubcategoriaAE = 423
End Enum

''' <summary>
''' Numbering starts at 1, so 0, the value of an unset variable, matches no payment form. The
''' explicit values run without gaps to GiftCard at 11.
''' </summary>
Public Enum TTipo_FormasPago
    Efectivo = 1
    Tarjeta = 2
    Cupones = 3
    Cheque = 4
    MonedaExtranjera = 5
    NotaCredito = 6
    Monedero = 7
    Puntos = 8
    Anticipos = 9
    CoPago = 10
    GiftCard = 11
    ' Names part 015 (TLealtad, TSincronizacion) uses; the e-wallet commission payment is paid by gift card.
    Monedero_Electronico = Monedero
    Cupon_Descuento = Cupones
    PagoComisionMonedero = GiftCard
End Enum

''' <summary>
''' Volumen is 1 and the rest count on, so General is 2 and Cliente is 3. An unset value (0) is no
''' promotion type.
''' </summary>
Public Enum TipoPromocion
    Volumen = 1
    General
    Cliente
End Enum

''' <summary>
''' Ninguno is 0, Advertencia 1 and Bloqueo 2, so an unset value means no restriction.
''' </summary>
Public Enum TTipoRestriccionFacturaObservacion
    Ninguno = 0
    Advertencia
    Bloqueo
End Enum

''' <summary>
''' NivelCalidad counts as 0 and Sino as 1, so the explicit 2 on Opcion continues the same count.
''' </summary>
Public Enum TipoPreguntas
    NivelCalidad
    Sino
    ''' <summary>A question answered by picking one of its options (part 011 Tpreguntas).</summary>
    Opcion = 2
End Enum

''' <summary>
''' Its numbers differ from TTipoDoc: Recibo is 0 here but 6 there, while Devolucion (3) matches and
''' Facturacion_Credito (4) matches Factura_Credito. Converting between the two enums by number can
''' therefore change meaning. For example, TipoDocumento.Recibo_CxC (6) becomes TTipoDoc.Recibo, and
''' TipoDocumento.Recibo (0) becomes TTipoDoc.Ninguno.
''' </summary>
Public Enum TipoDocumento
    Recibo = 0
    Facturacion_Contado = 1
    Apartados = 2
    Devolucion = 3
    Facturacion_Credito = 4
    Facturacion_Dev_Cedi = 5
    Recibo_CxC = 6
    Otro = 7
    Recibo_Servicio = 8
    Dev_Recibo_Servicio = 9

    ''' <summary>
    ''' Recibo_Transferencia sits at 90, apart from the run 0 to 9, so members added as 10 and up
    ''' stay clear of it until 90.
    ''' </summary>
    Recibo_Transferencia = 90
    ' Other names the callers use for the members above (receivable invoices are credit invoices).
    Facturas = Facturacion_Credito
    Devoluciones = Devolucion
End Enum

''' <summary>
''' Three of the names are second names. actualizar is 0 like tUP, eliminar is 2 like tDelete, and
''' sinCambios is 3 like tEqual, while tDown (1) has no other name.
''' </summary>
Public Enum TipoOperacionFile
    tUP = 0
    tDown = 1
    tDelete = 2
    tEqual = 3
    actualizar = tUP
    eliminar = tDelete
    sinCambios = tEqual
End Enum

''' <summary>
''' Ninguna and Alta repeat tLow (0) and tHigh (1), so an unset priority is low.
''' </summary>
Public Enum TipoOperacionPrioridad
    tLow = 0
    tHigh = 1
    Ninguna = tLow
    Alta = tHigh
End Enum

''' <summary>
''' Ninguno (0) is the default. The distinct values run 0 to 6, and CuentasXCobrar, TipoCredito and
''' RECIBO_APARTADO are second names for 2, 4 and 1.
''' </summary>
Public Enum TTipoRecibo
    Ninguno = 0
    Apartado = 1
    CuentasPorCobrar = 2
    Servicio = 3
    Credito = 4
    ''' <summary>The receipts part 016 lists in its receipt search.</summary>
    Compra = 5
    ' Other names the callers use for the members above.
    CuentasXCobrar = CuentasPorCobrar
    TipoCredito = Credito
    ' Part 020: the receipt that opens a register.
    APERTURA_CAJA = 6
    ' Name part 015 (TFacturacion) uses for the layaway receipt.
    RECIBO_APARTADO = Apartado
End Enum

''' <summary>
''' UM_Indefinido (0) is what an unset unit holds. The defined measures run 1 to 6 without gaps.
''' </summary>
Public Enum TTipo_Unidad_Medida
    UM_Indefinido = 0
    UM_Cantidad = 1
    UM_Longitud = 2
    UM_Peso = 3
    UM_Volumen = 4
    UM_Superficie = 5
    UM_Temperatura = 6
    ' Names the callers use for the same measures.
    Peso = UM_Peso
    Volumen = UM_Volumen
    ' Names part 015 (TInterfazCedi) uses for the dispatch units it reads by 3 and 4.
    Piezas = UM_Peso
    Bultos = UM_Volumen
    PresentacionComercial = UM_Peso
    UnidadControl = UM_Volumen
End Enum

''' <summary>
''' There are five distinct values, 0 to 4. The many names below all map onto them.
''' </summary>
Public Enum TTipo_Operacion
    SoloExistencias = 0
    SoloConsignacion = 1
    SoloCostoExistencias = 2
    SoloCostos = 3
    SoloRecepcionConCostos = 4
    ' Names part 025 uses for the queue entries it writes: quantity-only movements, cost-only
    ' adjustments, consignment returns, average-cost movements (cost and stock) and transfers
    ' received with their cost.
    Ajuste_Existencia = SoloExistencias
    Ingreso = SoloExistencias
    Egreso = SoloExistencias
    Salida = SoloExistencias
    Entrada = SoloExistencias
    Nuevo = SoloExistencias
    Inventario_Fisico = SoloExistencias
    ''' <summary>
    ''' Ajuste_Costo is 3, Devolucion_Inventario 1, the three Costo_Promedio names 2, and
    ''' Entrada_Costo 4.
    ''' </summary>
    Ajuste_Costo = SoloCostos
    Devolucion_Inventario = SoloConsignacion
    Costo_Promedio = SoloCostoExistencias
    Costo_Promedio_Sucursal = SoloCostoExistencias
    Costo_Promedio_M = SoloCostoExistencias
    Entrada_Costo = SoloRecepcionConCostos
    ' Names part 020 uses: an entry, a return that brings back stock and cost, and a return that
    ' brings back stock only.
    kEntrada = SoloExistencias
    ''' <summary>
    ''' DevolucionIngresoInventario is 2 and DevolucionIngresoExistencia is 0. The two returns
    ''' differ only in whether cost moves along with the stock.
    ''' </summary>
    DevolucionIngresoInventario = SoloCostoExistencias
    DevolucionIngresoExistencia = SoloExistencias
End Enum

''' <summary>
''' Aplica is 0, so an unset value reads as applies. NoAplica is 1 and Parcial is 2.
''' </summary>
Public Enum TTipo_transito
    Aplica = 0
    NoAplica = 1
    Parcial = 2
End Enum
End Namespace
