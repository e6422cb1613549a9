' Backs a reporting service: the main method turns a report-type value into one report object,
' runs it, and returns its DataSet, while the other methods insert, update, delete and read report
' description records and read an execution log by date. Every public method calls the inherited
' ValidarConexion with the key or connection string the caller supplies, does its work only when
' that returns True, and closes the inherited _Transaccion connection in a Finally block. The
' description and log objects are built on that same inherited connection. Report objects receive
' only the parameter object, and their own Transaccion connection is closed separately. Failures
' come back as values, never as thrown exceptions: an error DataSet, an error message string, or
' Nothing.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.Reportes
''' <summary>
''' Business-layer entry point for reports. All methods follow the same shape: validate the
''' connection, build a worker object, copy its result out, and close the shared connection in
''' Finally.
''' </summary>
Public Class TReport
    Inherits TControlBusiness
    Public Sub New()
        ' Every instance passes GalvoVel.LDPartner to the base constructor, so all methods here
        ' run with that same setting.
        MyBase.New(GalvoVel.LDPartner)
    End Sub

#Region "Reportes"
    ''' <summary>
    ''' Runs the report chosen by pParametros.Tipo and returns its data. It returns Nothing when
    ''' ValidarConexion fails or when Tipo matches no Case. It returns a one-row "Errores" DataSet
    ''' when the report's Generar returns False. It returns the DataSet from GenereDSError when
    ''' anything throws. Callers must therefore check for Nothing and inspect the table names before
    ''' treating the result as report data.
    ''' </summary>
    Public Function Generar_Reporte(pLlave As String, pParametros As AccesoTablas.TParamRep) As DataSet
        ' Nothing is the result for both an invalid connection and an unmapped report type,
        ' because neither path assigns dsReturn.
        Dim dsReturn As DataSet = Nothing
        Try
            ' No report object is built unless the connection check succeeds. The Finally close
            ' still runs either way.
            If ValidarConexion(pLlave) Then
                ' Declared as the common base type so that every Case can store its subclass here.
                ' Generar, Datos, Msg_error, Sql and Transaccion are then used through this one
                ' variable after the Select.
                Dim mRep As WELVAVEX.Reportes.TReporteBase = Nothing
                ' Each Case passes the same pParametros to exactly one report constructor. There
                ' is no Case Else, so an enum value missing from this list leaves mRep as Nothing
                ' and the method quietly returns Nothing. VB runs only the first matching Case, so
                ' a value listed twice would reach only its first entry. The group comments inside
                ' the Select are labels only and do not affect which Case matches.
                Select Case pParametros.Tipo
                    'Reportes de Inventario
                    Case AccesoTablas.TTipoReporte.Inv_AsientoResumen : mRep = New WELVAVEX.Reportes.TRepInv_AsientoResumen(pParametros)
                    Case AccesoTablas.TTipoReporte.Inv_Trazabilidad : mRep = New WELVAVEX.Reportes.TRepInv_Trazabilidad(pParametros)
                    Case AccesoTablas.TTipoReporte.InvContable : mRep = New WELVAVEX.Reportes.TRepInv_Contable(pParametros)
                    Case AccesoTablas.TTipoReporte.RegFact_VentaXTipoImpuesto : mRep = New WELVAVEX.Reportes.TRegFact_VentaXTipoImpuesto(pParametros)

                    'Reportes de Facturacion
                    Case AccesoTablas.TTipoReporte.ComisionPagos : mRep = New WELVAVEX.Reportes.TRepFact_ComisionPago(pParametros)
                    Case AccesoTablas.TTipoReporte.VentasXHora : mRep = New WELVAVEX.Reportes.TRepFact_VentasXHora(pParametros)
                    Case AccesoTablas.TTipoReporte.CorteVentas : mRep = New WELVAVEX.Reportes.TRepFact_CorteVentas(pParametros)
                    Case AccesoTablas.TTipoReporte.CorteVentasVendedor : mRep = New WELVAVEX.Reportes.TRepFact_CorteVentasVendedor(pParametros)
                    Case AccesoTablas.TTipoReporte.VentasXVendedor : mRep = New WELVAVEX.Reportes.TRepFact_VentasXVendedor(pParametros)
                    Case AccesoTablas.TTipoReporte.Fact_VentasXCliente : mRep = New WELVAVEX.Reportes.TRepFact_VentasXCliente(pParametros)
                    Case AccesoTablas.TTipoReporte.VentasConDescuento : mRep = New WELVAVEX.Reportes.TRepFact_VentasConDescuento(pParametros)
                    Case AccesoTablas.TTipoReporte.ApartadosConSaldo : mRep = New WELVAVEX.Reportes.TRepFact_ApartadosConSaldo(pParametros)
                    Case AccesoTablas.TTipoReporte.ApartadosVencidos : mRep = New WELVAVEX.Reportes.TRepFact_ApartadosVencidos(pParametros)
                    Case AccesoTablas.TTipoReporte.ApartadosAVencer : mRep = New WELVAVEX.Reportes.TRepFact_ApartadosAVencer(pParametros)
                    Case AccesoTablas.TTipoReporte.ApartadosAbonos : mRep = New WELVAVEX.Reportes.TRepFact_ApartadosAbonos(pParametros)
                    Case AccesoTablas.TTipoReporte.ApartadosArticulos : mRep = New WELVAVEX.Reportes.TRepFact_ApartadosArticulos(pParametros)
                    Case AccesoTablas.TTipoReporte.VentasXCategoria : mRep = New WELVAVEX.Reportes.TRepFact_VentasXCategoria(pParametros)
                    Case AccesoTablas.TTipoReporte.VentasXCategoriaEst : mRep = New WELVAVEX.Reportes.TRepFact_VentasXCategoriaEst(pParametros)
                    Case AccesoTablas.TTipoReporte.VentasXSubcategoria : mRep = New WELVAVEX.Reportes.TRepFact_VentasXSubcategoria(pParametros)
                    Case AccesoTablas.TTipoReporte.VentasXDepartamento : mRep = New WELVAVEX.Reportes.TRepFact_VentasXDepartamento(pParametros)
                    Case AccesoTablas.TTipoReporte.VentasXMarca : mRep = New WELVAVEX.Reportes.TRepFact_VentasXMarca(pParametros)
                    Case AccesoTablas.TTipoReporte.VentasXProveedor : mRep = New WELVAVEX.Reportes.TRepFact_VentasXProveedor(pParametros)
                    Case AccesoTablas.TTipoReporte.VentasXArticulo : mRep = New WELVAVEX.Reportes.TRepFact_VentasXArticulo(pParametros)
                    Case AccesoTablas.TTipoReporte.VentasXCamposPersonalizados : mRep = New WELVAVEX.Reportes.TRepFact_VentasXCamposPersonalizados(pParametros)
                    Case AccesoTablas.TTipoReporte.ListaClientes : mRep = New WELVAVEX.Reportes.TRepFact_ListaClientes(pParametros)
                    ' VentasXSubcategoriaAE builds the same class as VentasXSubcategoria. The two
                    ' requests differ only in what pParametros carries, including its Tipo.
                    Case AccesoTablas.TTipoReporte.VentasXSubcategoriaAE : mRep = New WELVAVEX.Reportes.TRepFact_VentasXSubcategoria(pParametros)
                    Case AccesoTablas.TTipoReporte.CobroTarjetas : mRep = New WELVAVEX.Reportes.TRepFAct_CobroTarjetas(pParametros)
                    Case AccesoTablas.TTipoReporte.DevolucionesconSaldos : mRep = New WELVAVEX.Reportes.TRegFact_DevolucionesconSaldos(pParametros)
                    Case AccesoTablas.TTipoReporte.ClientesPuntos : mRep = New WELVAVEX.Reportes.TRepFact_ClientesPuntos(pParametros)
                    Case AccesoTablas.TTipoReporte.ClientesAtendidosXSucursal : mRep = New WELVAVEX.Reportes.TRepFact_ClientesAtendidosXSucursal(pParametros)
                    Case AccesoTablas.TTipoReporte.CostoDeVentas : mRep = New WELVAVEX.Reportes.TRepFact_CostoDeVentas(pParametros)
                    Case AccesoTablas.TTipoReporte.ListadePrecios : mRep = New WELVAVEX.Reportes.TRepFact_ListadePrecios(pParametros)
                    Case AccesoTablas.TTipoReporte.ArticulosListadePrecios : mRep = New WELVAVEX.Reportes.TRepFact_ArticulosListadePrecios(pParametros)

                    'Reportes de Inventario
                    Case AccesoTablas.TTipoReporte.Inv_ArticulosComprometidos : mRep = New WELVAVEX.Reportes.TRepInv_ArticulosComprometidos(pParametros)
                    Case AccesoTablas.TTipoReporte.Inv_SaldosConPrecio : mRep = New WELVAVEX.Reportes.TRepInv_SaldosConPrecio(pParametros)
                    Case AccesoTablas.TTipoReporte.Inv_SaldosXMinMax : mRep = New WELVAVEX.Reportes.TRepInv_SaldosXMinMax(pParametros)
                    ' Both Inv_SaldosConCosto and Inv_SaldosConCostov2 land on
                    ' TRepInv_SaldosConCosto. Any difference between them has to come through
                    ' pParametros.
                    Case AccesoTablas.TTipoReporte.Inv_SaldosConCosto, AccesoTablas.TTipoReporte.Inv_SaldosConCostov2 : mRep = New WELVAVEX.Reportes.TRepInv_SaldosConCosto(pParametros)
                    Case AccesoTablas.TTipoReporte.Inv_ExistenciasNegativas : mRep = New WELVAVEX.Reportes.TRepInv_ExistenciasNegativas(pParametros)
                    Case AccesoTablas.TTipoReporte.VentasXCajero : mRep = New WELVAVEX.Reportes.TRepFact_VentasXCajero(pParametros)
                    Case AccesoTablas.TTipoReporte.Incidencias : mRep = New WELVAVEX.Reportes.TRepFact_Incidencias(pParametros)
                    Case AccesoTablas.TTipoReporte.Inv_LocalizacionDeArticulos : mRep = New WELVAVEX.Reportes.TRepInv_LocalizacionDeArticulos(pParametros)
                    Case AccesoTablas.TTipoReporte.Inv_Kardex : mRep = New WELVAVEX.Reportes.TRepInv_Kardex(pParametros)
                    Case AccesoTablas.TTipoReporte.Inv_MovimientosGenerales : mRep = New WELVAVEX.Reportes.TRepInv_MovimientosGenerales(pParametros)
                    Case AccesoTablas.TTipoReporte.Inv_MovimientosPendientes : mRep = New WELVAVEX.Reportes.TRepInv_MovimientosPendientes(pParametros)
                    ' Enum names and class names do not line up one to one in this block.
                    ' Inv_MovimientosTraslados builds TRepInv_Movimientos, while
                    ' Inv_MovimientosXBodega builds TRepInv_MovimientosTraslados. When changing
                    ' one of these, follow the Case, not the name.
                    Case AccesoTablas.TTipoReporte.Inv_MovimientosTraslados : mRep = New WELVAVEX.Reportes.TRepInv_Movimientos(pParametros)
                    Case AccesoTablas.TTipoReporte.Inv_MovimientosTrasladosEstado : mRep = New WELVAVEX.Reportes.TRepInv_MovimientoInventarioEstado(pParametros)
                    Case AccesoTablas.TTipoReporte.Inv_MovimientosXBodega : mRep = New WELVAVEX.Reportes.TRepInv_MovimientosTraslados(pParametros)
                    Case AccesoTablas.TTipoReporte.Inv_SaldosXCategoria : mRep = New WELVAVEX.Reportes.TRepInv_SaldosXCategoria(pParametros)
                    Case AccesoTablas.TTipoReporte.Inv_SaldosXSubcategoria : mRep = New WELVAVEX.Reportes.TRepInv_SaldosXSubcategoria(pParametros)
                    Case AccesoTablas.TTipoReporte.Inv_SaldosXCasa : mRep = New WELVAVEX.Reportes.TRepInv_SaldosXCasa(pParametros)
                    Case AccesoTablas.TTipoReporte.Inv_SaldosXMarca : mRep = New WELVAVEX.Reportes.TRepInv_SaldosXMarca(pParametros)
                    Case AccesoTablas.TTipoReporte.Inv_SaldosXDepartamento : mRep = New WELVAVEX.Reportes.TRepInv_SaldosXDepartamento(pParametros)
                    Case AccesoTablas.TTipoReporte.Inv_VentasxTicketsConDesc : mRep = New WELVAVEX.Reportes.TRepFact_VentasxTicketsConDesc(pParametros)


                    Case AccesoTablas.TTipoReporte.Inv_CostoCadenaSucursal : mRep = New WELVAVEX.Reportes.TRepInv_CostoCadenaSucursal(pParametros)
                    Case AccesoTablas.TTipoReporte.ArticulosEnValePendiente : mRep = New WELVAVEX.Reportes.TRepINV_ArticuloEnValePendiente(pParametros)
                    Case AccesoTablas.TTipoReporte.Inv_ComentariosMovimientos : mRep = New WELVAVEX.Reportes.TRepInv_ComentariosMovimientos(pParametros)

                    'Reporteria Behavior para Inventario
                    Case AccesoTablas.TTipoReporte.BoletaLocalCantEntrada : mRep = New WELVAVEX.Reportes.TRepInv_BoletaLocalCantEntrada(pParametros)
                    Case AccesoTablas.TTipoReporte.BoletaLocalCantFactura : mRep = New WELVAVEX.Reportes.TRepInv_BoletaLocalCantFactura(pParametros)
                    Case AccesoTablas.TTipoReporte.BoletaCEDIResumen : mRep = New WELVAVEX.Reportes.TRepInv_BoletaCEDIResumen(pParametros)
                    Case AccesoTablas.TTipoReporte.BoletaCEDIDetalle : mRep = New WELVAVEX.Reportes.TRepInv_BoletaCEDIDetalle(pParametros)
                    Case AccesoTablas.TTipoReporte.BoletaExteriorResumen : mRep = New WELVAVEX.Reportes.TRepInv_BoletaExteriorResumen(pParametros)
                    Case AccesoTablas.TTipoReporte.BoletaExteriorDetalle : mRep = New WELVAVEX.Reportes.TRepInv_BoletaExteriorDetalle(pParametros)
                    Case AccesoTablas.TTipoReporte.Inv_ArticulosAlmacenFiscal_x_ProvArt : mRep = New WELVAVEX.Reportes.TRepInv_ArticulosAlmacenFiscal_x_ProvArt(pParametros)
                    Case AccesoTablas.TTipoReporte.Inv_ArticulosAlmacenFiscal_x_Art : mRep = New WELVAVEX.Reportes.TRepInv_ArticulosAlmacenFiscal_x_Art(pParametros)
                    Case AccesoTablas.TTipoReporte.OrdenLocalResumen : mRep = New WELVAVEX.Reportes.TRepInv_OrdenLocalResumen(pParametros)
                    Case AccesoTablas.TTipoReporte.OrdenLocalDetalle : mRep = New WELVAVEX.Reportes.TRepInv_OrdenLocalDetalle(pParametros)
                    Case AccesoTablas.TTipoReporte.PorBodegaProveedor : mRep = New WELVAVEX.Reportes.TRepInv_PorBodegaProveedor(pParametros)
                    Case AccesoTablas.TTipoReporte.OrdenExteriorResumen : mRep = New WELVAVEX.Reportes.TRepInv_OrdenExteriorResumen(pParametros)
                    Case AccesoTablas.TTipoReporte.OrdenExteriorDetalle : mRep = New WELVAVEX.Reportes.TRepInv_OrdenExteriorDetalle(pParametros)


                    'Reportes de Compras
                    Case AccesoTablas.TTipoReporte.SugeridoAPedir : pParametros.TipoSugerido = 0 : mRep = New WELVAVEX.Reportes.TRepCom_SugeridoDetalle(pParametros)
                    ' Same class as above, with TipoSugerido set to 1 for SugeridoParaTransferir.
                    ' The assignment must stay ahead of the constructor on this line.
                    Case AccesoTablas.TTipoReporte.SugeridoParaTransferir : pParametros.TipoSugerido = 1 : mRep = New WELVAVEX.Reportes.TRepCom_SugeridoDetalle(pParametros)
                    ' TipoSugerido 2 selects the SugeridoAComprar variant of the shared class. A
                    ' new variant would need its own value here and handling inside that class.
                    Case AccesoTablas.TTipoReporte.SugeridoAComprar : pParametros.TipoSugerido = 2 : mRep = New WELVAVEX.Reportes.TRepCom_SugeridoDetalle(pParametros)
                    Case AccesoTablas.TTipoReporte.ArticulosSugeridos : mRep = New WELVAVEX.Reportes.TRepCom_ArticulosSugeridos(pParametros)
                    Case AccesoTablas.TTipoReporte.OrdenesGeneradas : mRep = New WELVAVEX.Reportes.TRepCom_OrdenesGeneradas(pParametros)
                    Case AccesoTablas.TTipoReporte.EfectividadxArticulo : mRep = New WELVAVEX.Reportes.TRepCom_EfectividadxArticulo(pParametros)
                    Case AccesoTablas.TTipoReporte.EfectividadxProveedor : mRep = New WELVAVEX.Reportes.TRepCom_EfectividadxProveedor(pParametros)
                    Case AccesoTablas.TTipoReporte.SugeridoDespachoProveedores : mRep = New WELVAVEX.Reportes.TRepCom_SugeridoDespachoProveedor(pParametros)

                    'Reportes de Utilidades
                    Case AccesoTablas.TTipoReporte.UtilidadXCategoriaEst : mRep = New WELVAVEX.Reportes.TRepFact_UtilidadXCategoriaEst(pParametros)
                    Case AccesoTablas.TTipoReporte.UtilidadXDeptoEst : mRep = New WELVAVEX.Reportes.TRepFact_UtilidadXDeptoEst(pParametros)
                    Case AccesoTablas.TTipoReporte.UtilidadXMarcaEst : mRep = New WELVAVEX.Reportes.TRepFact_UtilidadXMarcaEst(pParametros)
                    Case AccesoTablas.TTipoReporte.UtilidadXProveedorEst : mRep = New WELVAVEX.Reportes.TRepFact_UtilidadXProveedorEst(pParametros)
                    Case AccesoTablas.TTipoReporte.UtilidadXArticuloEst : mRep = New WELVAVEX.Reportes.TRepFact_UtilidadXArticuloEst(pParametros)
                    Case AccesoTablas.TTipoReporte.UtilidadXMejorArt : mRep = New WELVAVEX.Reportes.TRepFact_UtilidadXMejorArt(pParametros)
                    Case AccesoTablas.TTipoReporte.UtilidadXPorNiveles : mRep = New WELVAVEX.Reportes.TRepFact_UtilidadXPorNiveles(pParametros)

                    'Reportes de Facturacion
                    ' Graficos
                    Case AccesoTablas.TTipoReporte.VentasxSucursalEstGraf : mRep = New WELVAVEX.Reportes.TRepFact_VentasxSucursalEstGraf(pParametros)
                    Case AccesoTablas.TTipoReporte.VentasXSucursalResDia : mRep = New WELVAVEX.Reportes.TRepFact_VentasXSucursalResDia(pParametros)
                    Case AccesoTablas.TTipoReporte.VentasxSucursalEstGrafDolar : mRep = New WELVAVEX.Reportes.TRepFact_VentasxSucursalEstGrafDolar(pParametros)
                    Case AccesoTablas.TTipoReporte.VentasXSucursalResDiaDolar : mRep = New WELVAVEX.Reportes.TRepFact_VentasXSucursalResDiaDolar(pParametros)

                    'Reportes Detallados
                    Case AccesoTablas.TTipoReporte.VentasXCajeroDev : mRep = New WELVAVEX.Reportes.TRepFact_VentasXCajeroDev(pParametros)
                    Case AccesoTablas.TTipoReporte.VentasXDepartamentoDeta : mRep = New WELVAVEX.Reportes.TRepFact_VentasXDepartamentoDeta(pParametros)
                    Case AccesoTablas.TTipoReporte.VentasXDepartamentoGraf : mRep = New WELVAVEX.Reportes.TRepFact_VentasXDepartamentoGraf(pParametros)
                    Case AccesoTablas.TTipoReporte.VentasXProveedorDeta : mRep = New WELVAVEX.Reportes.TRepFact_VentasXProveedorDeta(pParametros)
                    Case AccesoTablas.TTipoReporte.VentasXCajeroDeta : mRep = New WELVAVEX.Reportes.TRepFact_VentasXCajeroDeta(pParametros)
                    Case AccesoTablas.TTipoReporte.VentasXExistenciaABC : mRep = New WELVAVEX.Reportes.TRepFact_VentasXExistenciaABC(pParametros)
                    Case AccesoTablas.TTipoReporte.VentasXCajas : mRep = New WELVAVEX.Reportes.TRepFact_VentasXCajas(pParametros)
                    Case AccesoTablas.TTipoReporte.VentasXCajaSucursal : mRep = New WELVAVEX.Reportes.TRepFact_VentasXCajaSucursal(pParametros)
                    Case AccesoTablas.TTipoReporte.Venta_Servicio : mRep = New WELVAVEX.Reportes.TRepFact_Venta_Servicio(pParametros)
                    Case AccesoTablas.TTipoReporte.VentasXTipoServicio : mRep = New WELVAVEX.Reportes.TRepFact_VentaTipoServicio(pParametros)
                    'Reportes de registros de presupuesto
                    Case AccesoTablas.TTipoReporte.CierreDiario : mRep = New WELVAVEX.Reportes.TRepFact_CierreDiario(pParametros)
                    Case AccesoTablas.TTipoReporte.CierreDetalle : mRep = New WELVAVEX.Reportes.TRepFact_CierreDetalle(pParametros)
                    Case AccesoTablas.TTipoReporte.CierreDetallexFP : mRep = New WELVAVEX.Reportes.TRepFact_CierreDetallexFP(pParametros)
                    Case AccesoTablas.TTipoReporte.VentasXCajeroCierre : mRep = New WELVAVEX.Reportes.TRepFact_VentasXCajeroCierre(pParametros)
                    Case AccesoTablas.TTipoReporte.CierreXCaja : mRep = New WELVAVEX.Reportes.TRepFact_CierreXCaja(pParametros)
                    Case AccesoTablas.TTipoReporte.MetasXSucursal : mRep = New WELVAVEX.Reportes.TRepFact_MetasXSucursal(pParametros)
                    Case AccesoTablas.TTipoReporte.CierreXCajero : mRep = New WELVAVEX.Reportes.TRepFact_CierreXCajero(pParametros)
                    Case AccesoTablas.TTipoReporte.CierreXCajero_FaltanteSobrante : mRep = New WELVAVEX.Reportes.TRepFact_CierreXCajero_FaltanteSobrante(pParametros)
                    Case AccesoTablas.TTipoReporte.CierreXSucursal : mRep = New WELVAVEX.Reportes.TRepFact_CierreXSucursal(pParametros)
                    ' PresupuestoXFP reuses TRepFact_CierreDetalle, the same class as
                    ' CierreDetalle. Both requests produce the same report type and differ only by
                    ' pParametros.
                    Case AccesoTablas.TTipoReporte.PresupuestoXFP : mRep = New WELVAVEX.Reportes.TRepFact_CierreDetalle(pParametros)
                    Case AccesoTablas.TTipoReporte.CierreXRetiroCaja : mRep = New WELVAVEX.Reportes.TRepFact_CierreXRetiroCaja(pParametros)
                    Case AccesoTablas.TTipoReporte.CierresXRetiroCajero : mRep = New WELVAVEX.Reportes.TRepFact_CierreXRetiroCajero(pParametros)
                    Case AccesoTablas.TTipoReporte.CierresXRetiroCajero_Detallado : mRep = New WELVAVEX.Reportes.TRepFact_CierreXRetiroCajero_Detallado(pParametros)
                    Case AccesoTablas.TTipoReporte.CierreXRetiroSucursal : mRep = New WELVAVEX.Reportes.TRepFact_CierreXRetiroSucursal(pParametros)

                    Case AccesoTablas.TTipoReporte.VentasXEncuesta : mRep = New WELVAVEX.Reportes.TRepFact_VentasXEncuesta(pParametros)
                    Case AccesoTablas.TTipoReporte.CierresPendientes : mRep = New WELVAVEX.Reportes.TRepFact_CierresPendientes(pParametros)
                    Case AccesoTablas.TTipoReporte.VentasxImpuesto : mRep = New WELVAVEX.Reportes.TRepFact_VentasxImpuesto(pParametros)


                    Case AccesoTablas.TTipoReporte.PedidoResumen : mRep = New WELVAVEX.Reportes.TRepInv_PedidoResumen(pParametros)
                    Case AccesoTablas.TTipoReporte.PedidoDetalle : mRep = New WELVAVEX.Reportes.TRepInv_PedidoDetalle(pParametros)
                    Case AccesoTablas.TTipoReporte.BitacoraAgente : mRep = New WELVAVEX.Reportes.TRepBitacoraAgenteWeb(pParametros)
                    Case AccesoTablas.TTipoReporte.Rutas : mRep = New WELVAVEX.Reportes.TRepInv_Rutas(pParametros)
                    Case AccesoTablas.TTipoReporte.Guias : mRep = New WELVAVEX.Reportes.TRepDoc_Guias(pParametros)
                    Case AccesoTablas.TTipoReporte.GuiasEstado : mRep = New WELVAVEX.Reportes.TRepGuias_Estado(pParametros)
                    Case AccesoTablas.TTipoReporte.FactParaBoleta : mRep = New WELVAVEX.Reportes.TRepInv_FactParaBoleta(pParametros)
                    Case AccesoTablas.TTipoReporte.Inv_DespRend : mRep = New WELVAVEX.Reportes.TRep_Inv_DespRend(pParametros)
                    Case AccesoTablas.TTipoReporte.Inv_DespClientes : mRep = New WELVAVEX.Reportes.TRep_Inv_DespClientes(pParametros)
                    Case AccesoTablas.TTipoReporte.Inv_DespRendUser : mRep = New WELVAVEX.Reportes.TRep_Inv_DespRendUser(pParametros)
                    Case AccesoTablas.TTipoReporte.DespachadosDetalle : mRep = New WELVAVEX.Reportes.TRep_Inv_DespDetEmp(pParametros)
                    Case AccesoTablas.TTipoReporte.Inv_DespRendXDia : mRep = New WELVAVEX.Reportes.TRep_Inv_DespRendXDia(pParametros)
                    Case AccesoTablas.TTipoReporte.Inv_Desp_RendXMes : mRep = New WELVAVEX.Reportes.TRep_Inv_Desp_RendXMes(pParametros)
                    Case AccesoTablas.TTipoReporte.MovimientosComprometidos : mRep = New WELVAVEX.Reportes.TRepInv_MovComprometidos(pParametros)
                    Case AccesoTablas.TTipoReporte.MovimientosTransitos : mRep = New WELVAVEX.Reportes.TRepInv_MovTransitos(pParametros)
                    Case AccesoTablas.TTipoReporte.Series : mRep = New WELVAVEX.Reportes.TRepFact_Series(pParametros)
                    Case AccesoTablas.TTipoReporte.PedidosEspEstado : mRep = New WELVAVEX.Reportes.TRepInv_PedidosEspEstados(pParametros)
                    Case AccesoTablas.TTipoReporte.PedidosEspEstadoDE : mRep = New WELVAVEX.Reportes.TRepInv_PedidosEspEstadosDE(pParametros)
                    Case AccesoTablas.TTipoReporte.PedidosEspXProveedor : mRep = New WELVAVEX.Reportes.TRepInv_PedidosEspXProveedor(pParametros)

                    Case AccesoTablas.TTipoReporte.PrefactXUsuario : mRep = New WELVAVEX.Reportes.TRepPrefactXUsuario(pParametros)
                    Case AccesoTablas.TTipoReporte.BitacoraGeneral : mRep = New WELVAVEX.Reportes.TRepSeg_BitacoraGeneral(pParametros)
                    Case AccesoTablas.TTipoReporte.BitacoraXOpcion : mRep = New WELVAVEX.Reportes.TRepSeg_BitacoraXOpcion(pParametros)
                    ' ProduccionXEmpleado is served by TRepFact_PV, whose name does not follow the
                    ' enum. Searching by the enum name will not find it.
                    Case AccesoTablas.TTipoReporte.ProduccionXEmpleado : mRep = New WELVAVEX.Reportes.TRepFact_PV(pParametros)

                    ' TallerInventario, TallerIngresoCliente and TrabajosPendienteEntrega all
                    ' build TRepTallerInventario. The class receives Tipo through pParametros.
                    Case AccesoTablas.TTipoReporte.TallerInventario : mRep = New WELVAVEX.Reportes.TRepTallerInventario(pParametros)
                    Case AccesoTablas.TTipoReporte.TallerIngresoCliente : mRep = New WELVAVEX.Reportes.TRepTallerInventario(pParametros)
                    Case AccesoTablas.TTipoReporte.TrabajosPendienteEntrega : mRep = New WELVAVEX.Reportes.TRepTallerInventario(pParametros)
                    Case AccesoTablas.TTipoReporte.VentasXZona : mRep = New WELVAVEX.Reportes.TRepFact_VentasXZona(pParametros)
                    Case AccesoTablas.TTipoReporte.ArticulosXProveedor : mRep = New WELVAVEX.Reportes.TRepInv_ArticulosXProveedor(pParametros)
                    Case AccesoTablas.TTipoReporte.VentaXTipoCliente : mRep = New WELVAVEX.Reportes.TRepFact_VentasXTipoCliente(pParametros)
                    Case AccesoTablas.TTipoReporte.VentasXClienteArticulo : mRep = New WELVAVEX.Reportes.TRepFact_VentasXClienteArticulo(pParametros)

                    Case AccesoTablas.TTipoReporte.BoletinPrecios : mRep = New WELVAVEX.Reportes.TRepInv_BoletinPrecio(pParametros)

                    'Reportes de Facturación
                    Case AccesoTablas.TTipoReporte.CF_Acciones_Otorgadas : mRep = New WELVAVEX.Reportes.TRepFact_CF_Acciones_Otorgadas(pParametros)
                    Case AccesoTablas.TTipoReporte.Inv_Res_Mov : mRep = New WELVAVEX.Reportes.TRepInv_Resumen_Mov(pParametros)
                    Case AccesoTablas.TTipoReporte.Inv_Fact_Proveedores : mRep = New WELVAVEX.Reportes.TRep_Inv_Fact_Proveedores(pParametros)

                    Case AccesoTablas.TTipoReporte.VentasxTarjetaCaja : mRep = New WELVAVEX.Reportes.TRepVentas_Tarjeta_Caja(pParametros)
                    Case AccesoTablas.TTipoReporte.VentasxTarjetaCajero : mRep = New WELVAVEX.Reportes.TRepVentas_Tarjeta_Cajero(pParametros)

                    'Expressa
                    Case AccesoTablas.TTipoReporte.VentaCallCenter : mRep = New WELVAVEX.Reportes.TRepExp_VentaCallCenter(pParametros)
                    Case AccesoTablas.TTipoReporte.AtencionRecepcionista : mRep = New WELVAVEX.Reportes.TRepExp_AtencionRecepcionista(pParametros)
                    Case AccesoTablas.TTipoReporte.TiempoHora : mRep = New WELVAVEX.Reportes.TRepExp_TiempoHora(pParametros)
                    Case AccesoTablas.TTipoReporte.PedidosPorZona : mRep = New WELVAVEX.Reportes.TRepExp_PedidoZona(pParametros)
                    Case AccesoTablas.TTipoReporte.PedidosPorHora : mRep = New WELVAVEX.Reportes.TRepExp_PedidoHora(pParametros)
                    Case AccesoTablas.TTipoReporte.PedidoPospuestos : mRep = New WELVAVEX.Reportes.TRepExp_PedidoPospuesto(pParametros)
                    ' The class name here is used exactly as declared elsewhere. Renaming it must
                    ' happen in both places at once.
                    Case AccesoTablas.TTipoReporte.RepartidorHoras : mRep = New WELVAVEX.Reportes.TRepExp_artidorHora(pParametros)
                    Case AccesoTablas.TTipoReporte.ClienteFrecuente : mRep = New WELVAVEX.Reportes.TRepExp_ClienteFrecuente(pParametros)
                    Case AccesoTablas.TTipoReporte.ClientePedidoRealizado : mRep = New WELVAVEX.Reportes.TRepExp_ClientePedidoRealizado(pParametros)
                    Case AccesoTablas.TTipoReporte.CompraServicioDomicilio : mRep = New WELVAVEX.Reportes.TRepExp_CompraServicioDomicilio(pParametros)
                    Case AccesoTablas.TTipoReporte.CompraColonia : mRep = New WELVAVEX.Reportes.TRepExp_CompraColonia(pParametros)
                    Case AccesoTablas.TTipoReporte.Pedido : mRep = New WELVAVEX.Reportes.TRepExp_Pedido(pParametros)
                    Case AccesoTablas.TTipoReporte.Observacion : mRep = New WELVAVEX.Reportes.TRepExp_Observacion(pParametros)
                    Case AccesoTablas.TTipoReporte.Orden_Repartidor : mRep = New WELVAVEX.Reportes.TRepExp_Orden_Repartidor(pParametros)
                    Case AccesoTablas.TTipoReporte.Pago_Repartidor : mRep = New WELVAVEX.Reportes.TRepExp_Pago_Repartidor(pParametros)

                    Case AccesoTablas.TTipoReporte.RegFact_ComisionXVend : mRep = New WELVAVEX.Reportes.TRegFact_ComisionXVendedor(pParametros)
                    Case AccesoTablas.TTipoReporte.DepositosRetiro : mRep = New WELVAVEX.Reportes.TRepInv_DepositosRetiro(pParametros)
                    Case AccesoTablas.TTipoReporte.RetiroDiversificado : mRep = New WELVAVEX.Reportes.TRepFact_RetiroDiversificado(pParametros)
                    Case AccesoTablas.TTipoReporte.Demanda : mRep = New WELVAVEX.Reportes.TRepCom_Demanda(pParametros)
                    Case AccesoTablas.TTipoReporte.PedidosEspeciales : mRep = New WELVAVEX.Reportes.TRepCom_PedidoEspecial(pParametros)

                    'Reportes de Equivalencia de Medidas
                    Case AccesoTablas.TTipoReporte.Inv_Equiv_Medidas : mRep = New WELVAVEX.Reportes.TRepInv_EquivalenciaMedidas(pParametros)
                    Case AccesoTablas.TTipoReporte.Fact_Equiv_Medidas : mRep = New WELVAVEX.Reportes.TRepFact_EquivalenciaMedidas(pParametros)

                    Case AccesoTablas.TTipoReporte.Fact_VentasXCuponAutomatico : mRep = New WELVAVEX.Reportes.TRepFact_VentasXArticuloCuponAutomatico(pParametros)
                    Case AccesoTablas.TTipoReporte.DespachadoGuiaTran : mRep = New WELVAVEX.Reportes.TRep_Inv_DespGuiaTransportista(pParametros)
                    Case AccesoTablas.TTipoReporte.UtilidadXRuta : mRep = New WELVAVEX.Reportes.TRepFact_UtilidadXRuta(pParametros)

                    'Reportes de Politicas de Precios
                    Case AccesoTablas.TTipoReporte.RepPre_DiferenciaPrecioArticulo : mRep = New WELVAVEX.Reportes.TRepPre_DiferenciaPrecioArticulo(pParametros)
                    Case AccesoTablas.TTipoReporte.RepPre_ArticuloXPolitica : mRep = New WELVAVEX.Reportes.TRepPre_ArticuloXPolitica(pParametros)
                    Case AccesoTablas.TTipoReporte.RepPre_PoliticaArticulo : mRep = New WELVAVEX.Reportes.TRepPre_PoliticaArticulo(pParametros)
                    Case AccesoTablas.TTipoReporte.RepPre_PoliticaModifica : mRep = New WELVAVEX.Reportes.TRepPre_PoliticaModifica(pParametros)
                    Case AccesoTablas.TTipoReporte.RepPre_PoliticaPrecio : mRep = New WELVAVEX.Reportes.TRepPre_PoliticaPrecio(pParametros)
                    Case AccesoTablas.TTipoReporte.RepPrePrecioPoliticaAsignada : mRep = New WELVAVEX.Reportes.TRepPrePrecioPoliticaAsignada(pParametros)
                    Case AccesoTablas.TTipoReporte.RepPre_PrecioSinAplicar : mRep = New WELVAVEX.Reportes.TRepPre_PrecioSinAplicar(pParametros)

                    Case AccesoTablas.TTipoReporte.Fact_VentasxSubcategoriaDetallado : mRep = New WELVAVEX.Reportes.TRepFact_VentasXSubcategoriaDetallado(pParametros)
                    Case AccesoTablas.TTipoReporte.Fact_CierreMensualInventario : mRep = New WELVAVEX.Reportes.TRepFact_CierreMensualInventario(pParametros)

                    '12.4.6.1
                    Case AccesoTablas.TTipoReporte.LocalxDevoluciones : mRep = New WELVAVEX.Reportes.TRepInv_LocalesvrsDevoluciones(pParametros)

                    '12.4.9
                    Case AccesoTablas.TTipoReporte.Evento : mRep = New WELVAVEX.Reportes.TRep_Evento(pParametros)

                    'VALUACION
                    Case AccesoTablas.TTipoReporte.Valuacion_Inventario : mRep = New WELVAVEX.Reportes.TRep_Valuacion_Inventario(pParametros)
                    Case AccesoTablas.TTipoReporte.Valuacion_Inventario_Resumen : mRep = New WELVAVEX.Reportes.TRep_Valuacion_Inventario_Resumen(pParametros)
                    'SERVICIOS EXTERNOS
                    Case AccesoTablas.TTipoReporte.Servicio_Externo_Venta_General : mRep = New WELVAVEX.Reportes.TRepFact_Servicio_Externo_Venta_General(pParametros)
                    Case AccesoTablas.TTipoReporte.Servicio_Externo_Proveedor_Servicio : mRep = New WELVAVEX.Reportes.TRepFact_Servicio_Externo_Proveedor_Servicio(pParametros)
                    'Monedero Electrónico
                    Case AccesoTablas.TTipoReporte.Mon_Estado_Cuenta : mRep = New WELVAVEX.Reportes.TRepMon_Estado_Cuenta(pParametros)
                    Case AccesoTablas.TTipoReporte.Mon_Tarjeta_Plan : mRep = New WELVAVEX.Reportes.TRepMon_Tarjeta_Plan(pParametros)

                    'Rep. Comision Por Vendedor
                    Case AccesoTablas.TTipoReporte.Comision_Vendedor : mRep = New WELVAVEX.Reportes.TRepCom_Comision_X_Vendedor(pParametros)
                    Case AccesoTablas.TTipoReporte.Venta_Top_Empresa : mRep = New WELVAVEX.Reportes.TRepFact_Venta_Top_Empresa(pParametros)
                    Case AccesoTablas.TTipoReporte.Venta_Top_Sucursal : mRep = New WELVAVEX.Reportes.TRepFact_Venta_Top_Sucursal(pParametros)
                    Case AccesoTablas.TTipoReporte.VentasXSucursalDetallado : mRep = New WELVAVEX.Reportes.TRepFact_VentasXSucursalDetallado(pParametros)
                    Case AccesoTablas.TTipoReporte.Ventas_Existencias : mRep = New WELVAVEX.Reportes.TRepInv_Ventas_Existencias(pParametros)
                    Case AccesoTablas.TTipoReporte.VentasPorVendedor : mRep = New WELVAVEX.Reportes.TRepFactVentasPorVendedor(pParametros)
                    'Logistica
                    Case AccesoTablas.TTipoReporte.Reporte_OrdenLocal_Resumido : mRep = New WELVAVEX.Reportes.TRepOrdenLocal_Resumido(pParametros)
                    Case AccesoTablas.TTipoReporte.Reporte_EntradaMercaderia_Resumido : mRep = New WELVAVEX.Reportes.TRepEntradaMercaderia_Resumido(pParametros)

                    Case AccesoTablas.TTipoReporte.Fact_PagosAutorizador : mRep = New WELVAVEX.Reportes.TRepFact_PagosAutorizador(pParametros)
                    Case AccesoTablas.TTipoReporte.Inv_VariacionCostos : mRep = New WELVAVEX.Reportes.TRep_Inv_VariacionCostos(pParametros)
                    Case AccesoTablas.TTipoReporte.DistribucionCompraCentralizada : mRep = New WELVAVEX.Reportes.TRepCom_DistribucionCompraCentralizada(pParametros)
                    Case AccesoTablas.TTipoReporte.MetasDetallado : mRep = New WELVAVEX.Reportes.TRegFact_MetasDetallado(pParametros)
                    Case AccesoTablas.TTipoReporte.Fact_Ventas_Vendedor_Departamento : mRep = New WELVAVEX.Reportes.TRep_Fact_Ventas_Vendedor_Departamento(pParametros)
                    Case AccesoTablas.TTipoReporte.ExitenciasXCategorias : mRep = New WELVAVEX.Reportes.TRepInv_ExistenciasCategorias(pParametros)
                    Case AccesoTablas.TTipoReporte.VentasPorProveedor : mRep = New WELVAVEX.Reportes.TRepFactVentasPorProveedor(pParametros)

                    Case AccesoTablas.TTipoReporte.Inv_ArticuloSinMovimiento : mRep = New WELVAVEX.Reportes.TRepInv_ArticuloSinMovimiento(pParametros)
                    Case AccesoTablas.TTipoReporte.Inv_Regalias_Pendientes : mRep = New WELVAVEX.Reportes.TRepInv_Regalias_Pendientes(pParametros)
                    ' The report type alone does not choose the class here. pParametros.Detallado
                    ' True picks the detailed traslados report, and False picks the summarized
                    ' one.
                    Case AccesoTablas.TTipoReporte.Inv_Regalias_Traslados : If pParametros.Detallado Then
                            mRep = New WELVAVEX.Reportes.TRepInv_Regalia_Traslados_Detallado(pParametros)
                        Else
                            mRep = New WELVAVEX.Reportes.TRepInv_Regalia_Traslados_Resumido(pParametros)
                        End If
                    Case AccesoTablas.TTipoReporte.VentasXVendedorClienteFact : mRep = New WELVAVEX.Reportes.TRepFact_VentasXVendedorClienteFact(pParametros)

                    Case AccesoTablas.TTipoReporte.BitacoraPrecios : mRep = New WELVAVEX.Reportes.TRepBitacora_Precios(pParametros)
                    ' Same Detallado switch as the regalias case: True builds the detailed pedidos
                    ' log report, and False builds the summarized one.
                    Case AccesoTablas.TTipoReporte.Inv_BitacoraPedidos : If pParametros.Detallado Then
                            mRep = New WELVAVEX.Reportes.TRepInv_BitacoraPedidosDetallado(pParametros)
                        Else
                            mRep = New WELVAVEX.Reportes.TRepInv_BitacoraPedidosResumido(pParametros)
                        End If
                    Case AccesoTablas.TTipoReporte.Reporte_Vale_Pendiente_Cliente : mRep = New WELVAVEX.Reportes.TRepINV_ValePendienteXCliente(pParametros)
                    Case AccesoTablas.TTipoReporte.Dep_AjusteManual : mRep = New WELVAVEX.Reportes.TRepDep_AjustesManuales(pParametros)
                    Case AccesoTablas.TTipoReporte.Dep_ReporteRetiroSinDep : mRep = New WELVAVEX.Reportes.TRepDep_RetiroSinDeposito(pParametros)
                    Case AccesoTablas.TTipoReporte.Dep_ReporteDepositoNC : mRep = New WELVAVEX.Reportes.TRepDep_DepositoyNC(pParametros)


                    Case AccesoTablas.TTipoReporte.Reporte_VentaCategoriaVendedor : mRep = New WELVAVEX.Reportes.TRepFact_VentasXCategoriaVendedor(pParametros)
                    Case AccesoTablas.TTipoReporte.Reporte_VentaDepartamentoNivel : mRep = New WELVAVEX.Reportes.TRepFact_VentasXCategoriaNiveles(pParametros)
                    Case AccesoTablas.TTipoReporte.Reporte_VentasPorArticulo : mRep = New WELVAVEX.Reportes.TRepFact_VentasXCategoriaArticulo(pParametros)
                    Case AccesoTablas.TTipoReporte.Reporte_VentaCategoriaDomicilio : mRep = New WELVAVEX.Reportes.TRepFact_VentasXCategoriaDomicilio(pParametros)
                    Case AccesoTablas.TTipoReporte.RegFact_VentasMensualesDetallado : mRep = New WELVAVEX.Reportes.TRegFact_VentasMensualesDetallado(pParametros)
                    Case AccesoTablas.TTipoReporte.RegINV_Regalias : mRep = New WELVAVEX.Reportes.TRegInv_Regalias(pParametros)

                    Case AccesoTablas.TTipoReporte.Inv_ComprobanteExistencias : mRep = New WELVAVEX.Reportes.TRepInv_ComprobanteExistencias(pParametros)

                    Case AccesoTablas.TTipoReporte.Inv_ArtConTransito : mRep = New WELVAVEX.Reportes.TRepInv_ArticulosConTransito(pParametros)
                    Case AccesoTablas.TTipoReporte.Inv_ArtConComprometido : mRep = New WELVAVEX.Reportes.TRepInv_ArticulosConComprometido(pParametros)

                End Select
                ' Nothing here means the Select found no Case for Tipo. In that case neither data
                ' nor an error table is produced.
                If Not mRep Is Nothing Then
                    ' Generar returning True means the report's Datos holds the result. That
                    ' DataSet is handed back as is, without a copy or any reshaping.
                    If mRep.Generar() Then
                        dsReturn = mRep.Datos
                    Else
                        ' On a False return, the failure is packaged as data instead of an
                        ' exception. The DataSet and its single table are both named "Errores",
                        ' with three columns that default to String because no type is given.
                        Dim dsError As New DataSet("Errores")
                        dsError.Tables.Add("Errores")
                        dsError.Tables(0).Columns.Add("Reporte")
                        dsError.Tables(0).Columns.Add("MensajeError")
                        dsError.Tables(0).Columns.Add("Consulta")
                        Dim Drw As DataRow = dsError.Tables(0).NewRow
                        ' The enum's ToString gives its member name. A failed Kardex request, for
                        ' example, stores "Inv_Kardex", which tells the caller which report
                        ' failed.
                        Drw.Item("Reporte") = pParametros.Tipo.ToString
                        Drw.Item("MensajeError") = mRep.Msg_error
                        ' The SQL text the report last built is returned alongside its message, so
                        ' the failing query can be inspected from the caller's side.
                        Drw.Item("Consulta") = mRep.Sql
                        dsError.Tables(0).Rows.Add(Drw)
                        dsReturn = dsError
                    End If
                End If
                ' The report owns its own Transaccion, which is separate from this object's
                ' _Transaccion. Its connection is closed here after Datos or the error row has
                ' been read, and this line runs only when no exception interrupted the steps
                ' above.
                If Not mRep Is Nothing Then mRep.Transaccion.Conexion.Close()
            End If
        Catch ex As Exception
            ' Any exception, whether from a constructor, Generar, or building the error table, is
            ' turned into the DataSet that GenereDSError builds from the message. Callers never
            ' see the exception itself.
            dsReturn = GenereDSError(ex.Message)
        Finally
            ' Runs on every path, including an invalid connection and an unmapped type, so the
            ' inherited connection is closed after each call.
            Me._Transaccion.Conexion.Close()
        End Try
        ' The value is one of four outcomes: report data, the "Errores" table, GenereDSError's
        ' result, or Nothing.
        Return dsReturn
    End Function
#End Region


#Region "Descripciones "

    ''' <summary>
    ''' Inserts one description record. It returns an empty string on success, the worker's
    ''' MSG_Error when Insert returns False, "Conexion invalid!" when validation fails, or the
    ''' exception message. An empty result is the only success signal.
    ''' </summary>
    Public Function Report_Descripciones_Insert(pConexion As String, pDatos As AccesoTablas.TRegDescripciones) As String
        Dim msg As String = ""
        Try
            If ValidarConexion(pConexion) Then
                ' The worker is built on this object's own _Transaccion connection. Closing that
                ' connection in Finally therefore also ends the worker's access.
                Dim MyData As New WELVAVEX.Reportes.TDescripciones(Me._Transaccion.Conexion)
                MyData.Col = pDatos
                ' msg stays empty unless Insert reports failure. That empty string is what the
                ' caller reads as success.
                If Not MyData.Insert() Then msg = MyData.MSG_Error
            Else
                ' This literal is the reply for a failed ValidarConexion in every string-returning
                ' method here. Callers compare against it.
                msg = "Conexion invalid!"
            End If
        Catch ex As Exception
            ' Exceptions become the returned message, so the string result mixes validation,
            ' data-layer and runtime errors.
            msg = ex.Message
        Finally
            ' Closed whatever the outcome, matching the other methods. Each call needs a fresh
            ' ValidarConexion.
            Me._Transaccion.Conexion.Close()
        End Try
        Return msg
    End Function

    ''' <summary>
    ''' Same contract as the insert: an empty string means success, and anything else is the error
    ''' text. The full record in pDatos is handed to the worker, which applies it through Modify.
    ''' </summary>
    Public Function Report_Descripciones_Update(pConexion As String, pDatos As AccesoTablas.TRegDescripciones) As String
        Dim msg As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim MyData As New WELVAVEX.Reportes.TDescripciones(Me._Transaccion.Conexion)
                MyData.Col = pDatos
                ' A False from Modify surfaces only as MSG_Error text. No exception is raised for
                ' a failed update.
                If Not MyData.Modify() Then msg = MyData.MSG_Error
            Else
                msg = "Conexion invalid!"
            End If
        Catch ex As Exception
            msg = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return msg
    End Function

    ''' <summary>
    ''' Deletes by key alone. Only Report_ID is placed on the worker's record before Remove, and the
    ''' rest of Col is left as the worker created it.
    ''' </summary>
    Public Function Report_Descripciones_Delete(pConexion As String, pReport_ID As Long) As String
        Dim msg As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim MyData As New WELVAVEX.Reportes.TDescripciones(Me._Transaccion.Conexion)
                ' Col is read here without being assigned first, so the worker must have created
                ' the record in its constructor for this line to work.
                MyData.Col.Report_ID = pReport_ID
                If Not MyData.Remove() Then msg = MyData.MSG_Error
            Else
                msg = "Conexion invalid!"
            End If
        Catch ex As Exception
            msg = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return msg
    End Function

    ''' <summary>
    ''' Loads one description record by Report_ID. It returns Nothing when validation fails, when
    ''' ListKey finds nothing or fails, or when an exception occurs, so a Nothing result does not
    ''' tell the caller which of these happened.
    ''' </summary>
    Public Function Report_Descripciones_ListKey(pConexion As String, pReport_ID As Long) As AccesoTablas.TRegDescripciones
        Dim mData As AccesoTablas.TRegDescripciones = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim MyData As New WELVAVEX.Reportes.TDescripciones(Me._Transaccion.Conexion)
                MyData.Col.Report_ID = pReport_ID
                ' Only a True from ListKey exposes the loaded record. The returned object is the
                ' worker's own Col instance.
                If MyData.ListKey() Then
                    mData = MyData.Col
                End If
            End If
        Catch ex As Exception
            ' Exceptions are reduced to Nothing, and the message is not returned. This differs
            ' from the string and DataSet methods.
            mData = Nothing
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return mData
    End Function

    ''' <summary>
    ''' Lists description records according to the filter in pParam. It returns the worker's Data on
    ''' success, and otherwise the DataSet from GenereDSError. This includes the invalid-connection
    ''' case, unlike Generar_Reporte, which returns Nothing there.
    ''' </summary>
    Public Function Report_Descripciones_List(pConexion As String, pParam As AccesoTablas.ParamFilter) As DataSet
        Dim dsReturn As DataSet = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim MyData As New WELVAVEX.Reportes.TDescripciones(Me._Transaccion.Conexion)
                ' pParam.Id is copied onto the record's Report_ID before List runs, and pParam
                ' itself is also passed to List.
                MyData.Col.Report_ID = pParam.Id
                If MyData.List(pParam) Then
                    dsReturn = MyData.Data
                Else
                    ' A False from List is turned into an error DataSet carrying the worker's
                    ' message, so the caller always receives a DataSet unless GenereDSError itself
                    ' returns Nothing.
                    dsReturn = GenereDSError(MyData.MSG_Error)
                End If
            Else
                ' Failed validation is also reported as an error DataSet, using the same "Conexion
                ' invalid!" text as the string-returning methods.
                dsReturn = GenereDSError("Conexion invalid!")
            End If
        Catch ex As Exception
            dsReturn = GenereDSError(ex.Message)
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return dsReturn
    End Function

#End Region

    ''' <summary>
    ''' Reads execution log rows for the dates and filters in pParametros, using TBitacoraEjecucion
    ''' on the inherited connection. It returns the worker's Data when Obtener_Registro_X_Fecha
    ''' returns True.
    ''' </summary>
    Public Function Bitacora_Obtener_Registro_X_Fecha(pConexion As String, pParametros As AccesoTablas.TParamRep) As DataSet
        Dim dsReturn As DataSet = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim MyData As New WELVAVEX.Reportes.TBitacoraEjecucion(Me._Transaccion.Conexion)
                ' A False result leaves dsReturn as Nothing. No error DataSet is built for it, and
                ' an invalid connection gives the same Nothing.
                If MyData.Obtener_Registro_X_Fecha(pParametros) Then
                    dsReturn = MyData.Data
                End If
            End If
        Catch ex As Exception
            ' Only exceptions produce an error DataSet here, so callers must handle both Nothing
            ' and GenereDSError's table.
            dsReturn = GenereDSError(ex.Message)
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        ' The result is the log data, Nothing, or GenereDSError's DataSet. The connection has
        ' already been closed by Finally.
        Return dsReturn
    End Function


End Class
