/*
 * Turns a report request into a DataSet. Generar_Reporte checks the caller's key, picks the report
 * class that matches pParametros.Tipo, runs it and returns either its data or a one-row error
 * table. The same class maintains report descriptions through TDescripciones (insert, update,
 * delete, single read, filtered list) and reads the execution log through TBitacoraEjecucion.
 * Every method first calls ValidarConexion and closes the inherited _Transaccion.Conexion on each
 * normal return, and none of them opens a transaction. Report classes are built from the
 * parameters alone and run on their own Transaccion, which Generar_Reporte closes separately.
 */
using WELVAVEX.AccesoTablas;
using WELVAVEX.Mensajes;
using WELVAVEX.Reportes;
using System.Data;

namespace WELVAVEX.ControlBusiness
{
    /// <summary>
    /// Inherits ValidarConexion, _Transaccion and GenereDSError from TControlBusiness, and every
    /// method below relies on them.
    /// </summary>
    public class TReport : TControlBusiness
    {
        /// <summary>
        /// The constructor sets this to an empty string, so readers never see null.
        /// </summary>
        public string MsgErrores { get; set; }

        /// <summary>
        /// Every TReport is constructed with these two fixed GalvoVel values, and callers cannot
        /// pass others.
        /// </summary>
        public TReport() : base(GalvoVel.Planilla, GalvoVel.Oficina) { MsgErrores = ""; }


        /// <summary>
        /// pLlave is the key handed to ValidarConexion. Returns null when the key is rejected, the
        /// report's Datos when Generar succeeds, or an error DataSet named Errores when it fails.
        /// Nothing here catches exceptions, so an exception from a report constructor or from
        /// Generar reaches the caller.
        /// </summary>
        public DataSet Generar_Reporte(string pLlave, TParamRep pParametros)
        {
            DataSet vRegistro = null;

            // A rejected key skips report construction entirely and falls through to closing the
            // inherited connection, leaving vRegistro null.
            if (ValidarConexion(pLlave))
            {
                // Declared as the base type so each case can assign a different report class, and
                // the code after the switch can run any of them through Generar, Datos, Msg_error,
                // Sql and Transaccion.
                TReporteBase vRepo = null;

                #region "GENERADOR CONEXIONES EJECUTEDREADER"

                // The report class of each Tipo, as 015's TReport.Generar_Reporte builds it; an
                // unlisted Tipo builds none and the method returns null.
                switch (pParametros.Tipo)
                {
                    // Each case only picks and constructs a class with pParametros. Generation
                    // happens once, after the switch, so the cases themselves do no report work.
                    case TTipoReporte.Inv_AsientoResumen: vRepo = new WELVAVEX.Reportes.TRepInv_AsientoResumen(pParametros); break;
                    case TTipoReporte.Inv_Trazabilidad: vRepo = new WELVAVEX.Reportes.TRepInv_Trazabilidad(pParametros); break;
                    case TTipoReporte.InvContable: vRepo = new WELVAVEX.Reportes.TRepInv_Contable(pParametros); break;
                    // Class names do not always follow the Tipo names or the TRep prefix
                    // (TRegFact_VentaXTipoImpuesto here, TRepFAct_CobroTarjetas further down), so
                    // find a report by its case label rather than by class name.
                    case TTipoReporte.RegFact_VentaXTipoImpuesto: vRepo = new WELVAVEX.Reportes.TRegFact_VentaXTipoImpuesto(pParametros); break;
                    case TTipoReporte.ComisionPagos: vRepo = new WELVAVEX.Reportes.TRepFact_ComisionPago(pParametros); break;
                    case TTipoReporte.VentasXHora: vRepo = new WELVAVEX.Reportes.TRepFact_VentasXHora(pParametros); break;
                    case TTipoReporte.CorteVentas: vRepo = new WELVAVEX.Reportes.TRepFact_CorteVentas(pParametros); break;
                    case TTipoReporte.CorteVentasVendedor: vRepo = new WELVAVEX.Reportes.TRepFact_CorteVentasVendedor(pParametros); break;
                    case TTipoReporte.VentasXVendedor: vRepo = new WELVAVEX.Reportes.TRepFact_VentasXVendedor(pParametros); break;
                    case TTipoReporte.Fact_VentasXCliente: vRepo = new WELVAVEX.Reportes.TRepFact_VentasXCliente(pParametros); break;
                    case TTipoReporte.VentasConDescuento: vRepo = new WELVAVEX.Reportes.TRepFact_VentasConDescuento(pParametros); break;
                    case TTipoReporte.ApartadosConSaldo: vRepo = new WELVAVEX.Reportes.TRepFact_ApartadosConSaldo(pParametros); break;
                    case TTipoReporte.ApartadosVencidos: vRepo = new WELVAVEX.Reportes.TRepFact_ApartadosVencidos(pParametros); break;
                    case TTipoReporte.ApartadosAVencer: vRepo = new WELVAVEX.Reportes.TRepFact_ApartadosAVencer(pParametros); break;
                    case TTipoReporte.ApartadosAbonos: vRepo = new WELVAVEX.Reportes.TRepFact_ApartadosAbonos(pParametros); break;
                    case TTipoReporte.ApartadosArticulos: vRepo = new WELVAVEX.Reportes.TRepFact_ApartadosArticulos(pParametros); break;
                    case TTipoReporte.VentasXCategoria: vRepo = new WELVAVEX.Reportes.TRepFact_VentasXCategoria(pParametros); break;
                    case TTipoReporte.VentasXCategoriaEst: vRepo = new WELVAVEX.Reportes.TRepFact_VentasXCategoriaEst(pParametros); break;
                    case TTipoReporte.VentasXSubcategoria: vRepo = new WELVAVEX.Reportes.TRepFact_VentasXSubcategoria(pParametros); break;
                    case TTipoReporte.VentasXDepartamento: vRepo = new WELVAVEX.Reportes.TRepFact_VentasXDepartamento(pParametros); break;
                    case TTipoReporte.VentasXMarca: vRepo = new WELVAVEX.Reportes.TRepFact_VentasXMarca(pParametros); break;
                    case TTipoReporte.VentasXProveedor: vRepo = new WELVAVEX.Reportes.TRepFact_VentasXProveedor(pParametros); break;
                    case TTipoReporte.VentasXArticulo: vRepo = new WELVAVEX.Reportes.TRepFact_VentasXArticulo(pParametros); break;
                    case TTipoReporte.VentasXCamposPersonalizados: vRepo = new WELVAVEX.Reportes.TRepFact_VentasXCamposPersonalizados(pParametros); break;
                    case TTipoReporte.ListaClientes: vRepo = new WELVAVEX.Reportes.TRepFact_ListaClientes(pParametros); break;
                    // Shares TRepFact_VentasXSubcategoria with VentasXSubcategoria above. Because
                    // the class is the same, only the values in pParametros can make these two
                    // Tipo produce different output.
                    case TTipoReporte.VentasXSubcategoriaAE: vRepo = new WELVAVEX.Reportes.TRepFact_VentasXSubcategoria(pParametros); break;
                    case TTipoReporte.CobroTarjetas: vRepo = new WELVAVEX.Reportes.TRepFAct_CobroTarjetas(pParametros); break;
                    case TTipoReporte.DevolucionesconSaldos: vRepo = new WELVAVEX.Reportes.TRegFact_DevolucionesconSaldos(pParametros); break;
                    case TTipoReporte.ClientesPuntos: vRepo = new WELVAVEX.Reportes.TRepFact_ClientesPuntos(pParametros); break;
                    case TTipoReporte.ClientesAtendidosXSucursal: vRepo = new WELVAVEX.Reportes.TRepFact_ClientesAtendidosXSucursal(pParametros); break;
                    case TTipoReporte.CostoDeVentas: vRepo = new WELVAVEX.Reportes.TRepFact_CostoDeVentas(pParametros); break;
                    case TTipoReporte.ListadePrecios: vRepo = new WELVAVEX.Reportes.TRepFact_ListadePrecios(pParametros); break;
                    case TTipoReporte.ArticulosListadePrecios: vRepo = new WELVAVEX.Reportes.TRepFact_ArticulosListadePrecios(pParametros); break;
                    case TTipoReporte.Inv_ArticulosComprometidos: vRepo = new WELVAVEX.Reportes.TRepInv_ArticulosComprometidos(pParametros); break;
                    case TTipoReporte.Inv_SaldosConPrecio: vRepo = new WELVAVEX.Reportes.TRepInv_SaldosConPrecio(pParametros); break;
                    case TTipoReporte.Inv_SaldosXMinMax: vRepo = new WELVAVEX.Reportes.TRepInv_SaldosXMinMax(pParametros); break;
                    case TTipoReporte.Inv_SaldosConCosto: vRepo = new WELVAVEX.Reportes.TRepInv_SaldosConCosto(pParametros); break;
                    case TTipoReporte.Inv_ExistenciasNegativas: vRepo = new WELVAVEX.Reportes.TRepInv_ExistenciasNegativas(pParametros); break;
                    case TTipoReporte.VentasXCajero: vRepo = new WELVAVEX.Reportes.TRepFact_VentasXCajero(pParametros); break;
                    case TTipoReporte.Incidencias: vRepo = new WELVAVEX.Reportes.TRepFact_Incidencias(pParametros); break;
                    case TTipoReporte.Inv_LocalizacionDeArticulos: vRepo = new WELVAVEX.Reportes.TRepInv_LocalizacionDeArticulos(pParametros); break;
                    case TTipoReporte.Inv_Kardex: vRepo = new WELVAVEX.Reportes.TRepInv_Kardex(pParametros); break;
                    case TTipoReporte.Inv_MovimientosGenerales: vRepo = new WELVAVEX.Reportes.TRepInv_MovimientosGenerales(pParametros); break;
                    case TTipoReporte.Inv_MovimientosPendientes: vRepo = new WELVAVEX.Reportes.TRepInv_MovimientosPendientes(pParametros); break;
                    // These three cases cross names. Inv_MovimientosTraslados builds
                    // TRepInv_Movimientos, while Inv_MovimientosXBodega builds
                    // TRepInv_MovimientosTraslados, so changing the class named after traslados
                    // affects the XBodega report.
                    case TTipoReporte.Inv_MovimientosTraslados: vRepo = new WELVAVEX.Reportes.TRepInv_Movimientos(pParametros); break;
                    case TTipoReporte.Inv_MovimientosTrasladosEstado: vRepo = new WELVAVEX.Reportes.TRepInv_MovimientoInventarioEstado(pParametros); break;
                    case TTipoReporte.Inv_MovimientosXBodega: vRepo = new WELVAVEX.Reportes.TRepInv_MovimientosTraslados(pParametros); break;
                    case TTipoReporte.Inv_SaldosXCategoria: vRepo = new WELVAVEX.Reportes.TRepInv_SaldosXCategoria(pParametros); break;
                    case TTipoReporte.Inv_SaldosXSubCategoria: vRepo = new WELVAVEX.Reportes.TRepInv_SaldosXSubcategoria(pParametros); break;
                    case TTipoReporte.Inv_SaldosXCasa: vRepo = new WELVAVEX.Reportes.TRepInv_SaldosXCasa(pParametros); break;
                    case TTipoReporte.Inv_SaldosXMarca: vRepo = new WELVAVEX.Reportes.TRepInv_SaldosXMarca(pParametros); break;
                    case TTipoReporte.Inv_SaldosXDepartamento: vRepo = new WELVAVEX.Reportes.TRepInv_SaldosXDepartamento(pParametros); break;
                    // Although the Tipo carries the Inv_ prefix, this case builds a Fact report
                    // class.
                    case TTipoReporte.Inv_VentasxTicketsConDesc: vRepo = new WELVAVEX.Reportes.TRepFact_VentasxTicketsConDesc(pParametros); break;
                    case TTipoReporte.Inv_CostoCadenaSucursal: vRepo = new WELVAVEX.Reportes.TRepInv_CostoCadenaSucursal(pParametros); break;
                    case TTipoReporte.ArticulosEnValePendiente: vRepo = new WELVAVEX.Reportes.TRepINV_ArticuloEnValePendiente(pParametros); break;
                    case TTipoReporte.Inv_ComentariosMovimientos: vRepo = new WELVAVEX.Reportes.TRepInv_ComentariosMovimientos(pParametros); break;
                    case TTipoReporte.BoletaLocalCantEntrada: vRepo = new WELVAVEX.Reportes.TRepInv_BoletaLocalCantEntrada(pParametros); break;
                    case TTipoReporte.BoletaLocalCantFactura: vRepo = new WELVAVEX.Reportes.TRepInv_BoletaLocalCantFactura(pParametros); break;
                    // The CEDI and exterior Boleta cases, like the Orden cases below, have
                    // separate resumen and detalle classes. This differs from the Detallado switch
                    // used for the regalías and order-log reports further down.
                    case TTipoReporte.BoletaCEDIResumen: vRepo = new WELVAVEX.Reportes.TRepInv_BoletaCEDIResumen(pParametros); break;
                    case TTipoReporte.BoletaCEDIDetalle: vRepo = new WELVAVEX.Reportes.TRepInv_BoletaCEDIDetalle(pParametros); break;
                    case TTipoReporte.BoletaExteriorResumen: vRepo = new WELVAVEX.Reportes.TRepInv_BoletaExteriorResumen(pParametros); break;
                    case TTipoReporte.BoletaExteriorDetalle: vRepo = new WELVAVEX.Reportes.TRepInv_BoletaExteriorDetalle(pParametros); break;
                    case TTipoReporte.Inv_ArticulosAlmacenFiscal_x_ProvArt: vRepo = new WELVAVEX.Reportes.TRepInv_ArticulosAlmacenFiscal_x_ProvArt(pParametros); break;
                    case TTipoReporte.Inv_ArticulosAlmacenFiscal_x_Art: vRepo = new WELVAVEX.Reportes.TRepInv_ArticulosAlmacenFiscal_x_Art(pParametros); break;
                    case TTipoReporte.OrdenLocalResumen: vRepo = new WELVAVEX.Reportes.TRepInv_OrdenLocalResumen(pParametros); break;
                    case TTipoReporte.OrdenLocalDetalle: vRepo = new WELVAVEX.Reportes.TRepInv_OrdenLocalDetalle(pParametros); break;
                    case TTipoReporte.PorBodegaProveedor: vRepo = new WELVAVEX.Reportes.TRepInv_PorBodegaProveedor(pParametros); break;
                    case TTipoReporte.OrdenExteriorResumen: vRepo = new WELVAVEX.Reportes.TRepInv_OrdenExteriorResumen(pParametros); break;
                    case TTipoReporte.OrdenExteriorDetalle: vRepo = new WELVAVEX.Reportes.TRepInv_OrdenExteriorDetalle(pParametros); break;
                    // The three suggestion Tipo share TRepCom_SugeridoDetalle and differ only by
                    // TipoSugerido, written into pParametros before the constructor receives it.
                    // SugeridoAPedir sets "0", SugeridoParaTransferir sets "1" and
                    // SugeridoAComprar sets "2".
                    case TTipoReporte.SugeridoAPedir: pParametros.TipoSugerido = "0"; vRepo = new WELVAVEX.Reportes.TRepCom_SugeridoDetalle(pParametros); break;
                    case TTipoReporte.SugeridoParaTransferir: pParametros.TipoSugerido = "1"; vRepo = new WELVAVEX.Reportes.TRepCom_SugeridoDetalle(pParametros); break;
                    case TTipoReporte.SugeridoAComprar: pParametros.TipoSugerido = "2"; vRepo = new WELVAVEX.Reportes.TRepCom_SugeridoDetalle(pParametros); break;
                    // Unlike the three cases above, this one leaves TipoSugerido as the caller set
                    // it.
                    case TTipoReporte.ArticulosSugeridos: vRepo = new WELVAVEX.Reportes.TRepCom_ArticulosSugeridos(pParametros); break;
                    case TTipoReporte.OrdenesGeneradas: vRepo = new WELVAVEX.Reportes.TRepCom_OrdenesGeneradas(pParametros); break;
                    case TTipoReporte.EfectividadxArticulo: vRepo = new WELVAVEX.Reportes.TRepCom_EfectividadxArticulo(pParametros); break;
                    case TTipoReporte.EfectividadxProveedor: vRepo = new WELVAVEX.Reportes.TRepCom_EfectividadxProveedor(pParametros); break;
                    case TTipoReporte.SugeridoDespachoProveedores: vRepo = new WELVAVEX.Reportes.TRepCom_SugeridoDespachoProveedor(pParametros); break;
                    case TTipoReporte.UtilidadXCategoriaEst: vRepo = new WELVAVEX.Reportes.TRepFact_UtilidadXCategoriaEst(pParametros); break;
                    case TTipoReporte.UtilidadXDeptoEst: vRepo = new WELVAVEX.Reportes.TRepFact_UtilidadXDeptoEst(pParametros); break;
                    case TTipoReporte.UtilidadXMarcaEst: vRepo = new WELVAVEX.Reportes.TRepFact_UtilidadXMarcaEst(pParametros); break;
                    case TTipoReporte.UtilidadXProveedorEst: vRepo = new WELVAVEX.Reportes.TRepFact_UtilidadXProveedorEst(pParametros); break;
                    case TTipoReporte.UtilidadXArticuloEst: vRepo = new WELVAVEX.Reportes.TRepFact_UtilidadXArticuloEst(pParametros); break;
                    case TTipoReporte.UtilidadXMejorArt: vRepo = new WELVAVEX.Reportes.TRepFact_UtilidadXMejorArt(pParametros); break;
                    case TTipoReporte.UtilidadXPorNiveles: vRepo = new WELVAVEX.Reportes.TRepFact_UtilidadXPorNiveles(pParametros); break;
                    case TTipoReporte.VentasxSucursalEstGraf: vRepo = new WELVAVEX.Reportes.TRepFact_VentasxSucursalEstGraf(pParametros); break;
                    case TTipoReporte.VentasXSucursalResDia: vRepo = new WELVAVEX.Reportes.TRepFact_VentasXSucursalResDia(pParametros); break;
                    // The Dolar reports have their own classes instead of a currency option on the
                    // shared sucursal classes.
                    case TTipoReporte.VentasxSucursalEstGrafDolar: vRepo = new WELVAVEX.Reportes.TRepFact_VentasxSucursalEstGrafDolar(pParametros); break;
                    case TTipoReporte.VentasXSucursalResDiaDolar: vRepo = new WELVAVEX.Reportes.TRepFact_VentasXSucursalResDiaDolar(pParametros); break;
                    case TTipoReporte.VentasXCajeroDev: vRepo = new WELVAVEX.Reportes.TRepFact_VentasXCajeroDev(pParametros); break;
                    case TTipoReporte.VentasXDepartamentoDeta: vRepo = new WELVAVEX.Reportes.TRepFact_VentasXDepartamentoDeta(pParametros); break;
                    case TTipoReporte.VentasXDepartamentoGraf: vRepo = new WELVAVEX.Reportes.TRepFact_VentasXDepartamentoGraf(pParametros); break;
                    case TTipoReporte.VentasXProveedorDeta: vRepo = new WELVAVEX.Reportes.TRepFact_VentasXProveedorDeta(pParametros); break;
                    case TTipoReporte.VentasXCajeroDeta: vRepo = new WELVAVEX.Reportes.TRepFact_VentasXCajeroDeta(pParametros); break;
                    case TTipoReporte.VentasXExistenciaABC: vRepo = new WELVAVEX.Reportes.TRepFact_VentasXExistenciaABC(pParametros); break;
                    case TTipoReporte.VentasXCajas: vRepo = new WELVAVEX.Reportes.TRepFact_VentasXCajas(pParametros); break;
                    case TTipoReporte.VentasXCajaSucursal: vRepo = new WELVAVEX.Reportes.TRepFact_VentasXCajaSucursal(pParametros); break;
                    case TTipoReporte.Venta_Servicio: vRepo = new WELVAVEX.Reportes.TRepFact_Venta_Servicio(pParametros); break;
                    case TTipoReporte.VentasXTipoServicio: vRepo = new WELVAVEX.Reportes.TRepFact_VentaTipoServicio(pParametros); break;
                    case TTipoReporte.CierreDiario: vRepo = new WELVAVEX.Reportes.TRepFact_CierreDiario(pParametros); break;
                    case TTipoReporte.CierreDetalle: vRepo = new WELVAVEX.Reportes.TRepFact_CierreDetalle(pParametros); break;
                    case TTipoReporte.CierreDetallexFP: vRepo = new WELVAVEX.Reportes.TRepFact_CierreDetallexFP(pParametros); break;
                    case TTipoReporte.VentasXCajeroCierre: vRepo = new WELVAVEX.Reportes.TRepFact_VentasXCajeroCierre(pParametros); break;
                    case TTipoReporte.CierreXCaja: vRepo = new WELVAVEX.Reportes.TRepFact_CierreXCaja(pParametros); break;
                    case TTipoReporte.MetasXSucursal: vRepo = new WELVAVEX.Reportes.TRepFact_MetasXSucursal(pParametros); break;
                    case TTipoReporte.CierreXCajero: vRepo = new WELVAVEX.Reportes.TRepFact_CierreXCajero(pParametros); break;
                    case TTipoReporte.CierreXCajero_FaltanteSobrante: vRepo = new WELVAVEX.Reportes.TRepFact_CierreXCajero_FaltanteSobrante(pParametros); break;
                    case TTipoReporte.CierreXSucursal: vRepo = new WELVAVEX.Reportes.TRepFact_CierreXSucursal(pParametros); break;
                    // PresupuestoXFP builds TRepFact_CierreDetalle, the same class as
                    // CierreDetalle, so any change to that class alters both reports.
                    case TTipoReporte.PresupuestoXFP: vRepo = new WELVAVEX.Reportes.TRepFact_CierreDetalle(pParametros); break;
                    case TTipoReporte.CierreXRetiroCaja: vRepo = new WELVAVEX.Reportes.TRepFact_CierreXRetiroCaja(pParametros); break;
                    case TTipoReporte.CierresXRetiroCajero: vRepo = new WELVAVEX.Reportes.TRepFact_CierreXRetiroCajero(pParametros); break;
                    case TTipoReporte.CierresXRetiroCajero_Detallado: vRepo = new WELVAVEX.Reportes.TRepFact_CierreXRetiroCajero_Detallado(pParametros); break;
                    case TTipoReporte.CierreXRetiroSucursal: vRepo = new WELVAVEX.Reportes.TRepFact_CierreXRetiroSucursal(pParametros); break;
                    case TTipoReporte.VentasXEncuesta: vRepo = new WELVAVEX.Reportes.TRepFact_VentasXEncuesta(pParametros); break;
                    case TTipoReporte.CierresPendientes: vRepo = new WELVAVEX.Reportes.TRepFact_CierresPendientes(pParametros); break;
                    case TTipoReporte.VentasxImpuesto: vRepo = new WELVAVEX.Reportes.TRepFact_VentasxImpuesto(pParametros); break;
                    case TTipoReporte.PedidoResumen: vRepo = new WELVAVEX.Reportes.TRepInv_PedidoResumen(pParametros); break;
                    case TTipoReporte.PedidoDetalle: vRepo = new WELVAVEX.Reportes.TRepInv_PedidoDetalle(pParametros); break;
                    case TTipoReporte.BitacoraAgente: vRepo = new WELVAVEX.Reportes.TRepBitacoraAgenteWeb(pParametros); break;
                    case TTipoReporte.Rutas: vRepo = new WELVAVEX.Reportes.TRepInv_Rutas(pParametros); break;
                    case TTipoReporte.Guias: vRepo = new WELVAVEX.Reportes.TRepDoc_Guias(pParametros); break;
                    case TTipoReporte.GuiasEstado: vRepo = new WELVAVEX.Reportes.TRepGuias_Estado(pParametros); break;
                    case TTipoReporte.FactParaBoleta: vRepo = new WELVAVEX.Reportes.TRepInv_FactParaBoleta(pParametros); break;
                    case TTipoReporte.Inv_DespRend: vRepo = new WELVAVEX.Reportes.TRep_Inv_DespRend(pParametros); break;
                    case TTipoReporte.Inv_DespClientes: vRepo = new WELVAVEX.Reportes.TRep_Inv_DespClientes(pParametros); break;
                    case TTipoReporte.Inv_DespRendUser: vRepo = new WELVAVEX.Reportes.TRep_Inv_DespRendUser(pParametros); break;
                    case TTipoReporte.DespachadosDetalle: vRepo = new WELVAVEX.Reportes.TRep_Inv_DespDetEmp(pParametros); break;
                    case TTipoReporte.Inv_DespRendXDia: vRepo = new WELVAVEX.Reportes.TRep_Inv_DespRendXDia(pParametros); break;
                    case TTipoReporte.Inv_Desp_RendXMes: vRepo = new WELVAVEX.Reportes.TRep_Inv_Desp_RendXMes(pParametros); break;
                    case TTipoReporte.MovimientosComprometidos: vRepo = new WELVAVEX.Reportes.TRepInv_MovComprometidos(pParametros); break;
                    case TTipoReporte.MovimientosTransitos: vRepo = new WELVAVEX.Reportes.TRepInv_MovTransitos(pParametros); break;
                    case TTipoReporte.Series: vRepo = new WELVAVEX.Reportes.TRepFact_Series(pParametros); break;
                    case TTipoReporte.PedidosEspEstado: vRepo = new WELVAVEX.Reportes.TRepInv_PedidosEspEstados(pParametros); break;
                    case TTipoReporte.PedidosEspEstadoDE: vRepo = new WELVAVEX.Reportes.TRepInv_PedidosEspEstadosDE(pParametros); break;
                    case TTipoReporte.PedidosEspXProveedor: vRepo = new WELVAVEX.Reportes.TRepInv_PedidosEspXProveedor(pParametros); break;
                    case TTipoReporte.PrefactXUsuario: vRepo = new WELVAVEX.Reportes.TRepPrefactXUsuario(pParametros); break;
                    case TTipoReporte.BitacoraGeneral: vRepo = new WELVAVEX.Reportes.TRepSeg_BitacoraGeneral(pParametros); break;
                    case TTipoReporte.BitacoraXOpcion: vRepo = new WELVAVEX.Reportes.TRepSeg_BitacoraXOpcion(pParametros); break;
                    case TTipoReporte.ProduccionXEmpleado: vRepo = new WELVAVEX.Reportes.TRepFact_PV(pParametros); break;
                    // TallerInventario, TallerIngresoCliente and TrabajosPendienteEntrega all
                    // build TRepTallerInventario. That one class serves all three, and only what
                    // pParametros carries, Tipo included, can tell them apart.
                    case TTipoReporte.TallerInventario: vRepo = new WELVAVEX.Reportes.TRepTallerInventario(pParametros); break;
                    case TTipoReporte.TallerIngresoCliente: vRepo = new WELVAVEX.Reportes.TRepTallerInventario(pParametros); break;
                    case TTipoReporte.TrabajosPendienteEntrega: vRepo = new WELVAVEX.Reportes.TRepTallerInventario(pParametros); break;
                    case TTipoReporte.VentasXZona: vRepo = new WELVAVEX.Reportes.TRepFact_VentasXZona(pParametros); break;
                    case TTipoReporte.ArticulosXProveedor: vRepo = new WELVAVEX.Reportes.TRepInv_ArticulosXProveedor(pParametros); break;
                    case TTipoReporte.VentaXTipoCliente: vRepo = new WELVAVEX.Reportes.TRepFact_VentasXTipoCliente(pParametros); break;
                    case TTipoReporte.VentasXClienteArticulo: vRepo = new WELVAVEX.Reportes.TRepFact_VentasXClienteArticulo(pParametros); break;
                    case TTipoReporte.BoletinPrecios: vRepo = new WELVAVEX.Reportes.TRepInv_BoletinPrecio(pParametros); break;
                    case TTipoReporte.CF_Acciones_Otorgadas: vRepo = new WELVAVEX.Reportes.TRepFact_CF_Acciones_Otorgadas(pParametros); break;
                    case TTipoReporte.Inv_Res_Mov: vRepo = new WELVAVEX.Reportes.TRepInv_Resumen_Mov(pParametros); break;
                    case TTipoReporte.Inv_Fact_Proveedores: vRepo = new WELVAVEX.Reportes.TRep_Inv_Fact_Proveedores(pParametros); break;
                    case TTipoReporte.VentasxTarjetaCaja: vRepo = new WELVAVEX.Reportes.TRepVentas_Tarjeta_Caja(pParametros); break;
                    case TTipoReporte.VentasxTarjetaCajero: vRepo = new WELVAVEX.Reportes.TRepVentas_Tarjeta_Cajero(pParametros); break;
                    // From here to Pago_Repartidor, each TRepExp_ case builds its own distinct
                    // class.
                    case TTipoReporte.VentaCallCenter: vRepo = new WELVAVEX.Reportes.TRepExp_VentaCallCenter(pParametros); break;
                    case TTipoReporte.AtencionRecepcionista: vRepo = new WELVAVEX.Reportes.TRepExp_AtencionRecepcionista(pParametros); break;
                    case TTipoReporte.TiempoHora: vRepo = new WELVAVEX.Reportes.TRepExp_TiempoHora(pParametros); break;
                    case TTipoReporte.PedidosPorZona: vRepo = new WELVAVEX.Reportes.TRepExp_PedidoZona(pParametros); break;
                    case TTipoReporte.PedidosPorHora: vRepo = new WELVAVEX.Reportes.TRepExp_PedidoHora(pParametros); break;
                    case TTipoReporte.PedidoPospuestos: vRepo = new WELVAVEX.Reportes.TRepExp_PedidoPospuesto(pParametros); break;
                    case TTipoReporte.RepartidorHoras: vRepo = new WELVAVEX.Reportes.TRepExp_artidorHora(pParametros); break;
                    case TTipoReporte.ClienteFrecuente: vRepo = new WELVAVEX.Reportes.TRepExp_ClienteFrecuente(pParametros); break;
                    case TTipoReporte.ClientePedidoRealizado: vRepo = new WELVAVEX.Reportes.TRepExp_ClientePedidoRealizado(pParametros); break;
                    case TTipoReporte.CompraServicioDomicilio: vRepo = new WELVAVEX.Reportes.TRepExp_CompraServicioDomicilio(pParametros); break;
                    case TTipoReporte.CompraColonia: vRepo = new WELVAVEX.Reportes.TRepExp_CompraColonia(pParametros); break;
                    case TTipoReporte.Pedido: vRepo = new WELVAVEX.Reportes.TRepExp_Pedido(pParametros); break;
                    case TTipoReporte.Observacion: vRepo = new WELVAVEX.Reportes.TRepExp_Observacion(pParametros); break;
                    case TTipoReporte.Orden_Repartidor: vRepo = new WELVAVEX.Reportes.TRepExp_Orden_Repartidor(pParametros); break;
                    case TTipoReporte.Pago_Repartidor: vRepo = new WELVAVEX.Reportes.TRepExp_Pago_Repartidor(pParametros); break;
                    case TTipoReporte.RegFact_ComisionXVend: vRepo = new WELVAVEX.Reportes.TRegFact_ComisionXVendedor(pParametros); break;
                    case TTipoReporte.DepositosRetiro: vRepo = new WELVAVEX.Reportes.TRepInv_DepositosRetiro(pParametros); break;
                    case TTipoReporte.RetiroDiversificado: vRepo = new WELVAVEX.Reportes.TRepFact_RetiroDiversificado(pParametros); break;
                    case TTipoReporte.Demanda: vRepo = new WELVAVEX.Reportes.TRepCom_Demanda(pParametros); break;
                    case TTipoReporte.PedidosEspeciales: vRepo = new WELVAVEX.Reportes.TRepCom_PedidoEspecial(pParametros); break;
                    case TTipoReporte.Inv_Equiv_Medidas: vRepo = new WELVAVEX.Reportes.TRepInv_EquivalenciaMedidas(pParametros); break;
                    case TTipoReporte.Fact_Equiv_Medidas: vRepo = new WELVAVEX.Reportes.TRepFact_EquivalenciaMedidas(pParametros); break;
                    case TTipoReporte.Fact_VentasXCuponAutomatico: vRepo = new WELVAVEX.Reportes.TRepFact_VentasXArticuloCuponAutomatico(pParametros); break;
                    case TTipoReporte.DespachadoGuiaTran: vRepo = new WELVAVEX.Reportes.TRep_Inv_DespGuiaTransportista(pParametros); break;
                    case TTipoReporte.UtilidadXRuta: vRepo = new WELVAVEX.Reportes.TRepFact_UtilidadXRuta(pParametros); break;
                    case TTipoReporte.RepPre_DiferenciaPrecioArticulo: vRepo = new WELVAVEX.Reportes.TRepPre_DiferenciaPrecioArticulo(pParametros); break;
                    case TTipoReporte.RepPre_ArticuloXPolitica: vRepo = new WELVAVEX.Reportes.TRepPre_ArticuloXPolitica(pParametros); break;
                    case TTipoReporte.RepPre_PoliticaArticulo: vRepo = new WELVAVEX.Reportes.TRepPre_PoliticaArticulo(pParametros); break;
                    case TTipoReporte.RepPre_PoliticaModifica: vRepo = new WELVAVEX.Reportes.TRepPre_PoliticaModifica(pParametros); break;
                    case TTipoReporte.RepPre_PoliticaPrecio: vRepo = new WELVAVEX.Reportes.TRepPre_PoliticaPrecio(pParametros); break;
                    case TTipoReporte.RepPrePrecioPoliticaAsignada: vRepo = new WELVAVEX.Reportes.TRepPrePrecioPoliticaAsignada(pParametros); break;
                    case TTipoReporte.RepPre_PrecioSinAplicar: vRepo = new WELVAVEX.Reportes.TRepPre_PrecioSinAplicar(pParametros); break;
                    case TTipoReporte.Fact_VentasXSubcategoriaDetallado: vRepo = new WELVAVEX.Reportes.TRepFact_VentasXSubcategoriaDetallado(pParametros); break;
                    case TTipoReporte.Fact_CierreMensualInventario: vRepo = new WELVAVEX.Reportes.TRepFact_CierreMensualInventario(pParametros); break;
                    case TTipoReporte.LocalxDevoluciones: vRepo = new WELVAVEX.Reportes.TRepInv_LocalesvrsDevoluciones(pParametros); break;
                    case TTipoReporte.Evento: vRepo = new WELVAVEX.Reportes.TRep_Evento(pParametros); break;
                    case TTipoReporte.Valuacion_Inventario: vRepo = new WELVAVEX.Reportes.TRep_Valuacion_Inventario(pParametros); break;
                    case TTipoReporte.Valuacion_Inventario_Resumen: vRepo = new WELVAVEX.Reportes.TRep_Valuacion_Inventario_Resumen(pParametros); break;
                    case TTipoReporte.Servicio_Externo_Venta_General: vRepo = new WELVAVEX.Reportes.TRepFact_Servicio_Externo_Venta_General(pParametros); break;
                    case TTipoReporte.Servicio_Externo_Proveedor_Servicio: vRepo = new WELVAVEX.Reportes.TRepFact_Servicio_Externo_Proveedor_Servicio(pParametros); break;
                    case TTipoReporte.Mon_Estado_Cuenta: vRepo = new WELVAVEX.Reportes.TRepMon_Estado_Cuenta(pParametros); break;
                    case TTipoReporte.Mon_Tarjeta_Plan: vRepo = new WELVAVEX.Reportes.TRepMon_Tarjeta_Plan(pParametros); break;
                    // Comision_Vendedor builds the TRepCom_ class, not TRegFact_ComisionXVendedor,
                    // which RegFact_ComisionXVend builds above.
                    case TTipoReporte.Comision_Vendedor: vRepo = new WELVAVEX.Reportes.TRepCom_Comision_X_Vendedor(pParametros); break;
                    case TTipoReporte.Venta_Top_Empresa: vRepo = new WELVAVEX.Reportes.TRepFact_Venta_Top_Empresa(pParametros); break;
                    case TTipoReporte.Venta_Top_Sucursal: vRepo = new WELVAVEX.Reportes.TRepFact_Venta_Top_Sucursal(pParametros); break;
                    case TTipoReporte.VentasXSucursalDetallado: vRepo = new WELVAVEX.Reportes.TRepFact_VentasXSucursalDetallado(pParametros); break;
                    case TTipoReporte.Ventas_Existencias: vRepo = new WELVAVEX.Reportes.TRepInv_Ventas_Existencias(pParametros); break;
                    case TTipoReporte.VentasPorVendedor: vRepo = new WELVAVEX.Reportes.TRepFactVentasPorVendedor(pParametros); break;
                    case TTipoReporte.Reporte_OrdenLocal_Resumido: vRepo = new WELVAVEX.Reportes.TRepOrdenLocal_Resumido(pParametros); break;
                    case TTipoReporte.Reporte_EntradaMercaderia_Resumido: vRepo = new WELVAVEX.Reportes.TRepEntradaMercaderia_Resumido(pParametros); break;
                    case TTipoReporte.Fact_PagosAutorizador: vRepo = new WELVAVEX.Reportes.TRepFact_PagosAutorizador(pParametros); break;
                    case TTipoReporte.Inv_VariacionCostos: vRepo = new WELVAVEX.Reportes.TRep_Inv_VariacionCostos(pParametros); break;
                    case TTipoReporte.DistribucionCompraCentralizada: vRepo = new WELVAVEX.Reportes.TRepCom_DistribucionCompraCentralizada(pParametros); break;
                    case TTipoReporte.MetasDetallado: vRepo = new WELVAVEX.Reportes.TRegFact_MetasDetallado(pParametros); break;
                    case TTipoReporte.Fact_Ventas_Vendedor_Departamento: vRepo = new WELVAVEX.Reportes.TRep_Fact_Ventas_Vendedor_Departamento(pParametros); break;
                    case TTipoReporte.ExitenciasXCategorias: vRepo = new WELVAVEX.Reportes.TRepInv_ExistenciasCategorias(pParametros); break;
                    case TTipoReporte.VentasPorProveedor: vRepo = new WELVAVEX.Reportes.TRepFactVentasPorProveedor(pParametros); break;
                    case TTipoReporte.Inv_ArticuloSinMovimiento: vRepo = new WELVAVEX.Reportes.TRepInv_ArticuloSinMovimiento(pParametros); break;
                    case TTipoReporte.Inv_Regalias_Pendientes: vRepo = new WELVAVEX.Reportes.TRepInv_Regalias_Pendientes(pParametros); break;
                    // Detallado picks the detailed or the summarized traslados class. The cast on
                    // the first branch gives the conditional expression the common type
                    // TReporteBase, since its two branches are different derived classes.
                    case TTipoReporte.Inv_Regalias_Traslados: vRepo = pParametros.Detallado ? (TReporteBase)new WELVAVEX.Reportes.TRepInv_Regalia_Traslados_Detallado(pParametros) : new WELVAVEX.Reportes.TRepInv_Regalia_Traslados_Resumido(pParametros); break;
                    case TTipoReporte.VentasXVendedorClienteFact: vRepo = new WELVAVEX.Reportes.TRepFact_VentasXVendedorClienteFact(pParametros); break;
                    case TTipoReporte.BitacoraPrecios: vRepo = new WELVAVEX.Reportes.TRepBitacora_Precios(pParametros); break;
                    // Same Detallado choice for the order-log reports, and it needs the same cast
                    // for the same reason.
                    case TTipoReporte.Inv_BitacoraPedidos: vRepo = pParametros.Detallado ? (TReporteBase)new WELVAVEX.Reportes.TRepInv_BitacoraPedidosDetallado(pParametros) : new WELVAVEX.Reportes.TRepInv_BitacoraPedidosResumido(pParametros); break;
                    case TTipoReporte.Reporte_Vale_Pendiente_Cliente: vRepo = new WELVAVEX.Reportes.TRepINV_ValePendienteXCliente(pParametros); break;
                    case TTipoReporte.Dep_AjusteManual: vRepo = new WELVAVEX.Reportes.TRepDep_AjustesManuales(pParametros); break;
                    case TTipoReporte.Dep_ReporteRetiroSinDep: vRepo = new WELVAVEX.Reportes.TRepDep_RetiroSinDeposito(pParametros); break;
                    case TTipoReporte.Dep_ReporteDepositoNC: vRepo = new WELVAVEX.Reportes.TRepDep_DepositoyNC(pParametros); break;
                    case TTipoReporte.Reporte_VentaCategoriaVendedor: vRepo = new WELVAVEX.Reportes.TRepFact_VentasXCategoriaVendedor(pParametros); break;
                    // Reporte_VentaDepartamentoNivel and Reporte_VentasPorArticulo both build
                    // VentasXCategoria classes (the Niveles and Articulo ones).
                    case TTipoReporte.Reporte_VentaDepartamentoNivel: vRepo = new WELVAVEX.Reportes.TRepFact_VentasXCategoriaNiveles(pParametros); break;
                    case TTipoReporte.Reporte_VentasPorArticulo: vRepo = new WELVAVEX.Reportes.TRepFact_VentasXCategoriaArticulo(pParametros); break;
                    case TTipoReporte.Reporte_VentaCategoriaDomicilio: vRepo = new WELVAVEX.Reportes.TRepFact_VentasXCategoriaDomicilio(pParametros); break;
                    case TTipoReporte.RegFact_VentasMensualesDetallado: vRepo = new WELVAVEX.Reportes.TRegFact_VentasMensualesDetallado(pParametros); break;
                    case TTipoReporte.RegINV_Regalias: vRepo = new WELVAVEX.Reportes.TRegInv_Regalias(pParametros); break;
                    case TTipoReporte.Inv_ComprobanteExistencias: vRepo = new WELVAVEX.Reportes.TRepInv_ComprobanteExistencias(pParametros); break;
                    case TTipoReporte.Inv_ArtConTransito: vRepo = new WELVAVEX.Reportes.TRepInv_ArticulosConTransito(pParametros); break;
                    case TTipoReporte.Inv_ArtConComprometido: vRepo = new WELVAVEX.Reportes.TRepInv_ArticulosConComprometido(pParametros); break;
                }

                // vRepo is set only when a case matched, so the error table below is built only
                // for a report that was constructed, ran and failed.
                if (vRepo != null)
                {

                    // Generar signals success as a bool. On success the report's Datos set is
                    // returned as it is, with whatever tables it holds.
                    if (vRepo.Generar())
                    {
                        vRegistro = vRepo.Datos;
                    }
                    else
                    {
                        // On failure the caller gets a DataSet named Errores holding one table,
                        // also named Errores, with string columns Reporte, MensajeError and
                        // Consulta and a single row. That row holds the Tipo name, the report's
                        // Msg_error and its Sql text; a failed CorteVentas run, for example,
                        // yields Reporte = "CorteVentas". Callers can recognise a failure by this
                        // table.
                        DataSet dsError = new DataSet("Errores");
                        dsError.Tables.Add("Errores");

                        dsError.Tables[0].Columns.Add("Reporte");
                        dsError.Tables[0].Columns.Add("MensajeError");
                        dsError.Tables[0].Columns.Add("Consulta");
                        DataRow row = dsError.Tables[0].NewRow();

                        row["Reporte"] = pParametros.Tipo.ToString();
                        row["MensajeError"] = vRepo.Msg_error;
                        row["Consulta"] = vRepo.Sql;

                        dsError.Tables[0].Rows.Add(row);

                        vRegistro = dsError;

                    }
                }


                #endregion
                // The report runs on its own Transaccion, so its connection is closed here, apart
                // from TReport's own connection, which is closed next.
                if (vRepo != null) vRepo.Transaccion.Conexion.Close();
            }
            // Runs whether or not the key was accepted, so a rejected key still closes the
            // inherited connection.
            _Transaccion.Conexion.Close();

            return vRegistro;

        }



        #region DESCRIPCION_DEL_REPORTE


        /// <summary>
        /// Inserts the description record pDatos as a single write with no transaction around it.
        /// Returns an empty string on success, the table object's MsgError on failure, or "Conexion
        /// invalid!" when the key is rejected, and closes the connection in all three cases.
        /// </summary>
        public string Report_Descripciones_Insert(string pConexion, TRegDescripciones pDatos)
        {
            string vMsg = "";

            if (ValidarConexion(pConexion))
            {
                TDescripciones vDescrip = new TDescripciones(_Transaccion.Conexion);

                vDescrip.Col = pDatos;

                if (!vDescrip.Insert()) { vMsg = vDescrip.MsgError; }


            }
            else
            {
                vMsg = "Conexion invalid!";

            }
            _Transaccion.Conexion.Close();

            return vMsg;
        }

        /// <summary>
        /// Same flow and return values as Report_Descripciones_Insert, but calls Modify to update
        /// the stored description from pDatos.
        /// </summary>
        public string Report_Descripciones_Update(string pConexion, TRegDescripciones pDatos)
        {
            string vMsg = "";

            if (ValidarConexion(pConexion))
            {
                TDescripciones vDescrip = new TDescripciones(_Transaccion.Conexion);

                vDescrip.Col = pDatos;

                if (!vDescrip.Modify()) { vMsg = vDescrip.MsgError; }


            }
            else
            {
                vMsg = "Conexion invalid!";

            }
            _Transaccion.Conexion.Close();

            return vMsg;
        }


        /// <summary>
        /// Deletes by pReport_ID alone. Only Report_ID is set on the Col record that the
        /// TDescripciones constructor already provides, and Remove works from that record. Return
        /// values match the insert and update methods.
        /// </summary>
        public string Report_Descripciones_Delete(string pConexion, long pReport_ID)
        {
            string vMsg = "";

            if (ValidarConexion(pConexion))
            {
                TDescripciones vDescrip = new TDescripciones(_Transaccion.Conexion);

                vDescrip.Col.Report_ID = pReport_ID;

                if (!vDescrip.Remove()) { vMsg = vDescrip.MsgError; }


            }
            else
            {
                vMsg = "Conexion invalid!";

            }
            _Transaccion.Conexion.Close();

            return vMsg;
        }

        /// <summary>
        /// Returns the filled Col record when ListKey finds it. It returns null both when the key
        /// is rejected and when the lookup fails, so null by itself does not tell which happened.
        /// </summary>
        public TRegDescripciones Report_Descripciones_ListKey(string pConexion, long pReport_ID)
        {
            TRegDescripciones vDescripcion = null;

            if (ValidarConexion(pConexion))
            {
                TDescripciones vDescrip = new TDescripciones(_Transaccion.Conexion);

                vDescrip.Col.Report_ID = pReport_ID;

                // The caller receives vDescrip.Col itself, the same object the table layer filled,
                // not a copy.
                if (vDescrip.ListKey()) { vDescripcion = vDescrip.Col; }


            }


            _Transaccion.Conexion.Close();

            return vDescripcion;
        }


        public DataSet Report_Descripciones_List(string pConexion, ParamFilter pParam)
        {
            DataSet vDataSet = null;

            if (ValidarConexion(pConexion))
            {
                TDescripciones vDescrip = new TDescripciones(_Transaccion.Conexion);

                // pParam.Id is copied into Col.Report_ID and pParam is also handed to List. Unlike
                // the single-record read, a failed List or a rejected key does not yield null but
                // the data set GenereDSError builds from the message.
                vDescrip.Col.Report_ID = pParam.Id;
                if (vDescrip.List(pParam)) { vDataSet = vDescrip.Data; } else { vDataSet = GenereDSError(vDescrip.MsgError); }


            }
            else
            {
                vDataSet = GenereDSError("Conexion invalid!");
            }


            _Transaccion.Conexion.Close();

            return vDataSet;
        }

        #endregion


        /// <summary>
        /// Returns null when the key is rejected or the log query fails; otherwise it returns the
        /// log's Data set.
        /// </summary>
        public DataSet Bitacora_Obtener_Registro_X_Fecha(string pConexion, TParamRep pParametros)
        {



            DataSet vResult = null;

            if (ValidarConexion(pConexion))
            {
                WELVAVEX.Reportes.TBitacoraEjecucion vBitacora = new WELVAVEX.Reportes.TBitacoraEjecucion(_Transaccion.Conexion);


                // Obtener_Registro_X_Fecha takes the whole report parameter object, and Data is
                // read only after that call succeeds.
                if (vBitacora.Obtener_Registro_X_Fecha(pParametros))
                {
                    vResult = vBitacora.Data; 
                }

            }


            // Closed on every normal return, including a rejected key or a failed query.
            _Transaccion.Conexion.Close();

            return vResult;
        }
    }
}
