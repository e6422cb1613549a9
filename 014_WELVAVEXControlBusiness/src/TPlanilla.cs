/*
 * Gives callers per-table operations for the Aguinaldo, Areas and AreaEmpresa tables: single-row
 * lookups, filtered lists, a calculation, inserts, updates, deletes and a sync of area-to-company
 * links. Each method checks the connection string with ValidarConexion, creates a new table-access
 * object on the shared _Transaccion.Conexion, loads key values or a whole record into its Cols,
 * and calls the table method. Reads return the filled record or list. Writes return an empty
 * string on success or an error text, and run inside BeginTransaction, then Commit or RollBack.
 * Exceptions are caught, logged through Save_Msg with the method name, and reported back in
 * MsgError or as the returned string.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using WELVAVEX.AccesoTablas;
using WELVAVEX.Planillas;
using WELVAVEX.RH;
using WELVAVEX.Contabilidad;
using WELVAVEX.Generales;
using WELVAVEX.Mensajes;

namespace WELVAVEX.ControlBusiness
{
    public partial class TPlanilla : TControlBusiness
    {
        //Tablas
        private TAguinaldo _Aguinaldo;        
        /// <summary>
        /// Each table field holds the access object that the most recent method created for that
        /// table. Methods overwrite it on every call, so its Cols and ColsList reflect only the
        /// latest operation on this instance.
        /// </summary>
        private TAreas _Areas;
        private TAreaEmpresa _AreaEmpresa;
        private TAccionPeriodicoEncabezado _AccionPeriodicoEncabezado;
        private TAccionPeriodicoDetalle _AccionPeriodicoDetalle;
        private TAccionPersonal _AccionPersonal;
        private TAsiento _Asiento;
        private TAsientoDeta _AsientoDeta;
        private TAudit _Audit;
        private TAuditoria _Auditoria;
        private TAumentos _Aumentos;
        private TBitacoraVacaciones _BitacoraVacaciones;
        private TCatalogo _Catalogo;
        private TCatalogoHist _CatalogoHist;
        private TCategoria _Categoria;
        private TCategoriasAP _CategoriasAP;
        private TCargaIngDedExcel _CargaIngDedExcel;
        private TCargaIngDedExceldetalle _CargaIngDedExceldetalle;
        private TCentroCosto _CentroCosto;        
        private TControlEntradasEncabezado _ControlEntradasEncabezado;
        private TCorporacion _Corporacion;
        private TCtasOficinas _CtasOficinas;
        private TCtasProvision _CtasProvision;
        private TDatosGenerales _DatosGral;
        private TDatosINS _DatosINS;        
        private TDeducNoAplicadas _DeducNoAplicadas;
        private TDetalleAccion _DetalleAccion;
        private TDetalleFormatoReporte _DetalleFormatoReporte;
        private TDocumentosEmbPension _DocumentosEmbPension;
        private TEncabezadoAdelantoCesantia _EncaAdelCes;
        private TMonedas _Monedas;
        private TDepartamentos _Departamentos;
        private TEmbargosPensiones _EmbargosPensiones;
        private TEmpleado _Empleado;
        private TEmpleadosDistribucion _EmpleadosDistribucion;
        private TEmpleadoImagen _EmpleadoImagen;
        private TEmpleadosUbicacion _EmpleadosUbicacion;
        private TEmpresas _Empresas;
        private TEncabezadoAsiento _EncabezadoAsiento;
        private TEncabezadoFormatoReporte _EncabezadoFormatoReporte;
        private TEncaPlantillas _EncaPlantillas;
        private TExcepcionesFeriados _ExcepcionesFeriados;
        private THorario _Horario;        
        private THorasNoLaboradas _HorasNoLaboradas;
        private TIncapacidad _Incapacidad;
        private TIngDedTemporales _IngDedTemporales;
        private TIngresosTempoDist _IngresosTempoDist;
        private TIngresosDeducciones _IngresosDeducciones;
        private TJornadaConst _JornadaConst;
        private TLibroSalarios _LibroSalarios;        
        private TOficinas _Oficinas;
        private TPais _Pais;
        private TParamCorreo _Correos;
        private TParametroCadena _ParametroCadena;
        private TParametroCadenaDatos _ParametroCadenaDatos;
        private TParametrosGenerales _ParametrosGenerales;
        private TParametrosPlanilla _ParametrosPlanilla;
        private TPermisos _Permisos;
        private TPlanillas _Planilla;
        private TPLNotasGen _PLNotasGen;
        private TPLChequesGen _PLChequesGen;
        private TPolizas _Polizas;
        private TProvEmpleado _ProvEmpleado;
        private TProvisiones _Provisiones;
        private TPuestos _Puestos;
        private TRangosRenta _RangosRenta;
        private TRangosEmbargo _RangosEmbargo;
        private TRangoReparto _RangoReparto;
        private TRangosVacacionesAcumuladas _RangoVacAcum;
        private TSalarioActual _SalarioActual;
        private TSicere _Sicere;
        private TSubTiposCuentas _SubTiposCuentas;
        private WELVAVEX.RH.TRH _TRH;
        private TTablaLiquidacion _TablaLiquidacion;
        private TTipoAsientos _Asientos;
        private TTipoHoraConst _TipoHoraConst;
        private TTipoJornada _TipoJornada;
        private TTipoJornadaConst _TipoJornadaConst;
        private TTipoPlanilla _TipoPlanilla;
        private TTipoSeguro _TipoSeguro;
        private TTraslado _Traslado;
        private TSalarioAdelanto _SalarioAdelanto;
        private TSecciones _Secciones;
        // Marcas
        private THorarioMarcas _HorarioMarcas;
        private THorarioMarcasDeta _HorarioMarcasDeta;
        private THorarioMarcasAsignacion _HorarioMarcasAsignacion;
        private THorarioMarcasParametro _HorarioMarcasParametro;
        private THorarioMarcasIngreso _HorarioMarcasIngreso;
        private THorarioMarcasJustificacion _HorarioMarcasJustificacion;
        private THorarioMarcasJustificacionDeta _HorarioMarcasJustificacionDeta;
        private TAumentosRetroActivos _AumentosRetroActivo;
        private TCambioPuestos _CambioPuestos;
        //Clases
        public string MsgErrores { get; set; }

        /// <summary>
        /// Passes GalvoVel.Generales and GalvoVel.Planillas to the base constructor, which is where
        /// _Transaccion and its connection come from.
        /// </summary>
        public TPlanilla() : base(GalvoVel.Generales, GalvoVel.Planillas)
        {
            // MsgErrores starts empty, so a reader sees no error until something assigns it.
            MsgErrores = "";
        }

        /// <summary>
        /// CONSTRUCTOR DE CLASE
        /// </summary>
        /// <param name="acceso">OBJETO QUE TRAE LA INFORMACION GENERAL DE LA CONEXION A LA BASE DE DATOS</param>
        public TPlanilla(Acceso_Generico acceso) : base(acceso)
        {
            // Same initial state as the parameterless constructor, but the connection data comes
            // from the caller's Acceso_Generico.
            MsgErrores = "";
        }

        #region CONTROL DE TABLAS
        #region Aguinaldo
        /// <summary>
        /// Looks up one row by its five-part key (empresa, empleado, tipo de planilla, año, meses).
        /// If ListKey finds no row, the caller gets a fresh TRegAguinaldo with MsgError unset, so
        /// "not found" looks the same as an empty record.
        /// </summary>
        public TRegAguinaldo Aguinaldo_Consulta(string pConexion, Int32 pEmpresa, Int32 pEmpleado, Int32 pTipoPlanilla, Int32 pAno, Int32 pMeses)
        {
            var lTablaRetorno = new TRegAguinaldo();
            try
            {
                _Aguinaldo = new TAguinaldo(_Transaccion.Conexion);

                if (ValidarConexion(pConexion))
                {
                    _Aguinaldo = new TAguinaldo(_Transaccion.Conexion);

                    // All five key columns must be set on Cols before ListKey, because ListKey
                    // reads its key from Cols and on success leaves the found values there.
                    _Aguinaldo.Cols.Empresa = pEmpresa;
                    _Aguinaldo.Cols.Empleado = pEmpleado;
                    _Aguinaldo.Cols.TipoPlanilla = pTipoPlanilla;
                    _Aguinaldo.Cols.Ano = pAno;
                    _Aguinaldo.Cols.Meses = pMeses;

                    if (_Aguinaldo.ListKey())
                    {
                        lTablaRetorno = _Aguinaldo.Cols;
                    }

                }
                else
                {
                    lTablaRetorno = new TRegAguinaldo { MsgError = "Conexión inválida" };
                }

                // The connection is closed only on the normal path; the catch block returns
                // without closing it.
                _Transaccion.Conexion.Close();
                return lTablaRetorno;
            }
            catch (Exception lEx)
            {
                // On an exception, a new record carries only the exception text in MsgError. The
                // same text is logged, labelled with this method's name.
                lTablaRetorno = new TRegAguinaldo { MsgError = lEx.Message };
                this.Save_Msg(lEx.Message, "Aguinaldo_Consulta ");
                return lTablaRetorno;
            }
        }

        /// <summary>
        /// The calculation itself happens in TAguinaldo.CalculoAguinaldoNicargua over the given
        /// date range; this method only passes the arguments through. On success it returns the
        /// record that the calculation leaves in Cols. On a false result it returns an empty record
        /// with no MsgError.
        /// </summary>
        public TRegAguinaldo CalculoAguinaldoNicargua(string pConexion, int pEmpresa, Int32 pEmpleado, Int32 pTipoPlanilla, DateTime pFechaInicial, DateTime pFechaFinal)
        {
            var lTablaRetorno = new TRegAguinaldo();
            try
            {
                _Aguinaldo = new TAguinaldo(_Transaccion.Conexion);

                if (ValidarConexion(pConexion))
                {
                    _Aguinaldo = new TAguinaldo(_Transaccion.Conexion);
                    if (_Aguinaldo.CalculoAguinaldoNicargua(pEmpresa, pEmpleado, pTipoPlanilla, pFechaInicial, pFechaFinal))
                    {
                        lTablaRetorno = _Aguinaldo.Cols;
                    }

                }
                else
                {
                    lTablaRetorno = new TRegAguinaldo { MsgError = "Conexión inválida" };
                }

                _Transaccion.Conexion.Close();
                return lTablaRetorno;
            }
            catch (Exception lEx)
            {
                lTablaRetorno = new TRegAguinaldo { MsgError = lEx.Message };
                this.Save_Msg(lEx.Message, "CalculoAguinaldoNicargua ");
                return lTablaRetorno;
            }
        }

        /// <summary>
        /// Errors come back inside the list: when listing fails or the connection is invalid, the
        /// result is a one-element list whose item holds only MsgError. For example, a bad
        /// pConexion returns [ { MsgError = "Conexión inválida" } ], so callers must check the
        /// first item's MsgError before treating it as data.
        /// </summary>
        public List<TRegAguinaldo> Aguinaldo_Listar(string pConexion, ParamFilter pParam)
        {
            List<TRegAguinaldo> lColsTabla = new List<TRegAguinaldo>();
            try
            {
                if (ValidarConexion(pConexion))
                {
                    _Aguinaldo = new TAguinaldo(_Transaccion.Conexion);

                    if (_Aguinaldo.Listar(pParam))
                    {
                        // On success the list is the table object's own ColsList, not a copy.
                        lColsTabla = _Aguinaldo.ColsList;
                    }
                    else
                    {
                        var lStTabla = new TRegAguinaldo { MsgError = _Aguinaldo.MsgError };
                        lColsTabla.Add(lStTabla);
                    }
                }
                else
                {
                    var lStTabla = new TRegAguinaldo { MsgError = "Conexión inválida" };
                    lColsTabla.Add(lStTabla);
                }

                _Transaccion.Conexion.Close();
                return lColsTabla;
            }
            catch (Exception lEx)
            {
                _Transaccion.RollBack();
                var lStTabla = new TRegAguinaldo { MsgError = lEx.Message };
                lColsTabla.Add(lStTabla);
                this.Save_Msg(lEx.Message, "Aguinaldo_Listar ");
                return lColsTabla;
            }
        }

        /// <summary>
        /// Opens the transaction before validating the connection, so every early return below must
        /// roll back first. The empty string returned on the success path is the success signal;
        /// any other text is an error message.
        /// </summary>
        public string Aguinaldo_Guardar(string pConexion, TRegAguinaldo pAguinaldo)
        {
            try
            {
                _Transaccion.BeginTransaction();

                string _lMsgError = "";

                if (ValidarConexion(pConexion))
                {
                    _Aguinaldo = new TAguinaldo(_Transaccion.Conexion);
                    // The caller's record replaces Cols entirely, so Guardar inserts exactly the
                    // values the caller supplied.
                    _Aguinaldo.Cols = pAguinaldo;
                    if (!_Aguinaldo.Guardar())
                    {
                        // Rolling back before returning discards anything the failed Guardar may
                        // have written.
                        _Transaccion.RollBack();
                        return _lMsgError = _Aguinaldo.MsgError;
                    }
                    _lMsgError = "";
                }
                else
                {
                    _Transaccion.RollBack();
                    return _lMsgError = "Conexión inválida";
                }

                // Commit comes before Close so the insert is made permanent while the connection
                // is still open.
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return _lMsgError;
            }
            catch (Exception lEx)
            {
                // Any exception, including one thrown by BeginTransaction or ValidarConexion,
                // rolls back and returns the exception text instead of an empty string.
                _Transaccion.RollBack();
                this.Save_Msg(lEx.Message, "Aguinaldo_Guardar ");
                return lEx.Message;
            }
        }

        /// <summary>
        /// Follows the same transaction pattern as Aguinaldo_Guardar but calls Modificar, which
        /// updates the row identified by the key values inside pAguinaldo.
        /// </summary>
        public string Aguinaldo_Modificar(string pConexion, TRegAguinaldo pAguinaldo)
        {
            try
            {
                _Transaccion.BeginTransaction();

                string _lMsgError = "";

                if (ValidarConexion(pConexion))
                {
                    _Aguinaldo = new TAguinaldo(_Transaccion.Conexion);
                    _Aguinaldo.Cols = pAguinaldo;
                    if (!_Aguinaldo.Modificar())
                    {
                        _Transaccion.RollBack();
                        return _lMsgError = _Aguinaldo.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return _lMsgError = "Conexión inválida";
                }

                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return _lMsgError;
            }
            catch (Exception lEx)
            {
                _Transaccion.RollBack();
                this.Save_Msg( lEx.Message, "Aguinaldo_Modificar ");
                return lEx.Message;
            }
        }

        /// <summary>
        /// Only the five key columns are set before Eliminar, so the row removed is chosen by key
        /// alone; the other columns of Cols keep their defaults.
        /// </summary>
        public string Aguinaldo_Eliminar(string pConexion, Int32 pEmpresa, Int32 pEmpleado, Int32 pTipoPlanilla, Int32 pAno, Int32 pMeses)
        {
            try
            {
                _Transaccion.BeginTransaction();

                string _lMsgError = "";

                if (ValidarConexion(pConexion))
                {
                    _Aguinaldo = new TAguinaldo(_Transaccion.Conexion);

                    _Aguinaldo.Cols.Empresa = pEmpresa;
                    _Aguinaldo.Cols.Empleado = pEmpleado;
                    _Aguinaldo.Cols.TipoPlanilla = pTipoPlanilla;
                    _Aguinaldo.Cols.Ano = pAno;
                    _Aguinaldo.Cols.Meses = pMeses;

                    if (!_Aguinaldo.Eliminar())
                    {
                        _Transaccion.RollBack();
                        return _lMsgError = _Aguinaldo.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return _lMsgError = "Conexión inválida";
                }

                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return _lMsgError;
            }
            catch (Exception lEx)
            {
                _Transaccion.RollBack();
                this.Save_Msg(lEx.Message, "Aguinaldo_Eliminar ");
                return lEx.Message;
            }
        }
        #endregion
        #region Areas
        /// <summary>
        /// Looks up one area by Id. As with Aguinaldo_Consulta, a missing Id returns an empty
        /// TRegAreas with no MsgError.
        /// </summary>
        public TRegAreas Areas_Consulta(string pConexion, int pId)
        {
            var lTablaRetorno = new TRegAreas();
            try
            {
                _Areas = new TAreas(_Transaccion.Conexion);

                if (ValidarConexion(pConexion))
                {
                    _Areas = new TAreas(_Transaccion.Conexion);

                    _Areas.Cols.Id = pId;

                    if (_Areas.ListKey())
                    {
                        lTablaRetorno = _Areas.Cols;
                    }

                }
                else
                {
                    lTablaRetorno = new TRegAreas { MsgError = "Conexión inválida" };
                }

                _Transaccion.Conexion.Close();
                return lTablaRetorno;
            }
            catch (Exception lEx)
            {
                lTablaRetorno = new TRegAreas { MsgError = lEx.Message };
                this.Save_Msg(lEx.Message, "Areas_Consulta ");
                return lTablaRetorno;
            }
        }

        /// <summary>
        /// Makes the stored company links of one area match pListaAreaEmpresa by inserting what is
        /// new and deleting what is gone, all in one transaction. For example, if the area is
        /// stored with companies {1,2} and the list holds {2,3}, company 3 is inserted, company 1
        /// is deleted, and company 2 is left unchanged. Rows matched in both lists are never
        /// updated, so other columns of an existing link do not change.
        /// </summary>
        public string AreaEmpresa_Guardar(string pConexion, List<TRegAreaEmpresa> pListaAreaEmpresa)
        {
            try
            {
                _Transaccion.BeginTransaction();

                string _lMsgError = "";

                if (ValidarConexion(pConexion))
                {
                    _AreaEmpresa = new TAreaEmpresa(_Transaccion.Conexion);

                    // The area is taken from the first element only, so every element is expected
                    // to share that Area. An empty list makes FirstOrDefault return null; the
                    // property access then throws, and the catch rolls back and returns the
                    // exception text.
                    var _lId = pListaAreaEmpresa.FirstOrDefault().Area;
                    var _lAreasEmpresa = new List<TRegAreaEmpresa>();

                    // Filters only by Area, so _lAreasEmpresa ends up holding every company
                    // currently linked to that area. If Listar fails, the list stays empty and
                    // every incoming element is treated as new.
                    if (_AreaEmpresa.Listar(new ParamFilter
                    {
                        Area = _lId
                    }))
                    {
                        _lAreasEmpresa = _AreaEmpresa.ColsList;
                    }

                    //Datos a insertar
                    var _lListaIn = (
                    from _lAreaNueva in pListaAreaEmpresa
                    join _lAreaActual in _lAreasEmpresa on _lAreaNueva.Empresa equals _lAreaActual.Empresa into subAreaEmpresa
                    from _lAreaActual in subAreaEmpresa.DefaultIfEmpty()
                    where _lAreaActual == null
                    select _lAreaNueva).ToList();

                    // _lListaIn is a left join on Empresa that keeps incoming rows with no stored
                    // match. If the incoming list names the same company twice, both copies are
                    // inserted.
                    foreach (TRegAreaEmpresa _lRegAreaEmpresa in _lListaIn)
                    {
                        // The shared access object is reused for each row by swapping its Cols
                        // before every Guardar.
                        _AreaEmpresa.Cols = _lRegAreaEmpresa;

                        if (!_AreaEmpresa.Guardar())
                        {
                            // Throwing instead of returning sends control to the catch, which
                            // rolls back every insert and delete already done in this call, so the
                            // sync is all-or-nothing.
                            throw (new Exception(_AreaEmpresa.MsgError));
                        }
                    }

                    //Registros a borrar
                    var _lListaOut = (
                    from _lAreaActual in _lAreasEmpresa
                    join _lAreaNueva in pListaAreaEmpresa on _lAreaActual.Empresa equals _lAreaNueva.Empresa into subAreaEmpresa
                    from _lAreaNueva in subAreaEmpresa.DefaultIfEmpty()
                    where _lAreaNueva == null
                    select _lAreaActual).ToList();

                    // _lListaOut is the reverse left join: stored rows whose Empresa does not
                    // appear in the incoming list. Deletes run only after all inserts have
                    // succeeded.
                    foreach (TRegAreaEmpresa _lRegAreaEmpresa in _lListaOut)
                    {
                        _AreaEmpresa.Cols = _lRegAreaEmpresa;

                        // Each delete uses the stored row as read by Listar, so its key values
                        // match the database exactly.
                        if (!_AreaEmpresa.Eliminar())
                        {
                            // The table's own MsgError is replaced by a fixed message that blames
                            // existing references, whatever the actual cause of the failed
                            // Eliminar.
                            throw (new Exception("Imposible borrar los datos. Existen referencias"));
                        }
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return _lMsgError = "Conexión inválida";
                }

                // Reached only when every insert and delete succeeded. Commit applies them
                // together, and an empty string tells the caller the sync worked.
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return _lMsgError;
            }
            catch (Exception lEx)
            {
                _Transaccion.RollBack();
                this.Save_Msg(lEx.Message, "AreaEmpresa_Guardar ");
                return lEx.Message;
            }
        }

        /// <summary>
        /// Lists areas with the same error-in-list convention as Aguinaldo_Listar: on failure, a
        /// single item carrying only MsgError.
        /// </summary>
        public List<TRegAreas> Areas_Listar(string pConexion, ParamFilter pParam)
        {
            List<TRegAreas> lColsTabla = new List<TRegAreas>();
            try
            {
                if (ValidarConexion(pConexion))
                {
                    _Areas = new TAreas(_Transaccion.Conexion);

                    if (_Areas.Listar(pParam))
                    {
                        lColsTabla = _Areas.ColsList;
                    }
                    else
                    {
                        var lStTabla = new TRegAreas { MsgError = _Areas.MsgError };
                        lColsTabla.Add(lStTabla);
                    }
                }
                else
                {
                    var lStTabla = new TRegAreas { MsgError = "Conexión inválida" };
                    lColsTabla.Add(lStTabla);
                }

                _Transaccion.Conexion.Close();
                return lColsTabla;
            }
            catch (Exception lEx)
            {
                // The rollback runs inside the catch even though this read path never opened a
                // transaction.
                _Transaccion.RollBack();
                var lStTabla = new TRegAreas { MsgError = lEx.Message };
                lColsTabla.Add(lStTabla);
                this.Save_Msg(lEx.Message, "Areas_Listar ");
                return lColsTabla;
            }
        }

        /// <summary>
        /// Same flow and error handling as Areas_Listar, but it calls TAreas.ListarEmpresa, so
        /// which rows come back for pParam depends on that method rather than on Listar.
        /// </summary>
        public List<TRegAreas> Areas_ListarEmpresa(string pConexion, ParamFilter pParam)
        {
            List<TRegAreas> lColsTabla = new List<TRegAreas>();
            try
            {
                if (ValidarConexion(pConexion))
                {
                    _Areas = new TAreas(_Transaccion.Conexion);

                    if (_Areas.ListarEmpresa(pParam))
                    {
                        // On success the caller receives ListarEmpresa's ColsList directly; a
                        // failed ListarEmpresa instead yields one item with the table's MsgError.
                        lColsTabla = _Areas.ColsList;
                    }
                    else
                    {
                        var lStTabla = new TRegAreas { MsgError = _Areas.MsgError };
                        lColsTabla.Add(lStTabla);
                    }
                }
                else
                {
                    var lStTabla = new TRegAreas { MsgError = "Conexión inválida" };
                    lColsTabla.Add(lStTabla);
                }

                _Transaccion.Conexion.Close();
                return lColsTabla;
            }
            catch (Exception lEx)
            {
                _Transaccion.RollBack();
                var lStTabla = new TRegAreas { MsgError = lEx.Message };
                lColsTabla.Add(lStTabla);
                this.Save_Msg(lEx.Message, "Areas_ListarEmpresa ");
                return lColsTabla;
            }
        }

        #endregion
        #endregion
    }
}
