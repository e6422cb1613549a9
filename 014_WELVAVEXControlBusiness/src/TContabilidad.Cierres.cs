/*
 * Provides the accounting operations of a business facade. These cover saving, changing and
 * deleting profit centers, fiscal-close rows and counters; single-row and list queries; the
 * monthly close; and the fiscal-year close with its profit roll-up up the account and cost-center
 * trees. The write methods share one pattern: begin a transaction on the shared _Transaccion,
 * check pConexion with ValidarConexion, bind a table object to _Transaccion.Conexion and fill its
 * Cols, call it, then commit and close, or roll back and return an error text. Read methods open
 * no transaction and report failure through MsgError on the returned record or list.
 * Contabilidad_CerrarPeriodo constructs the _Catalogo, _CatalogoXCentroCosto, _CentroCosto and
 * _CierreFiscal fields before calling the private summing step and the two recursive roll-up
 * methods, which use those fields without building them.
 */
using System;
using System.Collections.Generic;
using System.Data.SqlClient;
using WELVAVEX.AccesoDatos;
using WELVAVEX.AccesoTablas;
using WELVAVEX.Contabilidad;
using WELVAVEX.Planillas;

namespace WELVAVEX.ControlBusiness
{
    public partial class TContabilidad : TControlBusiness
    {
        #region Metodos encapsulados Centros_Utilidad
        /// <summary>
        /// Metodo para guardar Centros de Utilidad
        /// </summary>
        /// <param name="pConexion"></param>
        /// <param name="pCentrosUtilidad"></param>
        /// <returns></returns>
        public string CentrosUtilidad_Guardar(string pConexion,
                                              TRegCentrosUtilidad pCentrosUtilidad)
        {
            // Returns the new record's ID as text on success, or an error text on failure, so a
            // caller has to tell the two apart by content rather than by whether the result is
            // empty.
            try
            {
                // The transaction is opened before the connection check, so every exit below, the
                // invalid-connection branch included, has to roll back or commit it.
                _Transaccion.BeginTransaction();
                string lResultado = "";
                if (ValidarConexion(pConexion))
                {
                    // A fresh table object is bound to the transaction's connection on each call,
                    // so nothing left in _CentrosUtilidad from an earlier call reaches this one.
                    _CentrosUtilidad = new WELVAVEX.Contabilidad.TCentrosUtilidad(_Transaccion.Conexion);
                    _CentrosUtilidad.Cols = pCentrosUtilidad;
                    if (!_CentrosUtilidad.Guardar())
                    {
                        _Transaccion.RollBack();
                        // The table object's MsgError becomes the return value after the rollback,
                        // so nothing from this call is kept.
                        return lResultado = _CentrosUtilidad.MsgError;
                    }
                    else
                    {
                        // The ID is read back from Cols after Guardar has run; its text form is
                        // the success result.
                        lResultado = _CentrosUtilidad.Cols.ID.ToString();
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    // Fixed text returned when ValidarConexion rejects pConexion; no table call is
                    // made in that case.
                    return lResultado = "Conexión inválida";
                }
                // Commit is done before the connection is closed, and only on the path where every
                // step succeeded.
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return lResultado;
            }
            catch (Exception ex)
            {
                // Any exception rolls back the transaction and is logged through Save_Msg, tagged
                // with the method name. Its message is then returned as the result, so callers
                // receive text and never an exception.
                _Transaccion.RollBack();
                WELVAVEX.Mensajes.Metodos.Save_Msg(this, ex.Message, "CentrosUtilidad_Guardar ");
                return ex.Message;
            }
        }
        /// <summary>
        /// Metodo para modificar Centros de utilidad
        /// </summary>
        /// <param name="pConexion"></param>
        /// <param name="pCentrosUtilidad"></param>
        /// <returns></returns>
        public string CentrosUtilidad_Modificar(string pConexion,
                                                TRegCentrosUtilidad pCentrosUtilidad)
        {
            // Returns an empty string on success, and the table object's MsgError, the
            // invalid-connection text or an exception message otherwise. An empty result therefore
            // means the update was committed.
            try
            {
                _Transaccion.BeginTransaction();
                string lResultado = "";
                if (ValidarConexion(pConexion))
                {
                    _CentrosUtilidad = new WELVAVEX.Contabilidad.TCentrosUtilidad(_Transaccion.Conexion);
                    _CentrosUtilidad.Cols = pCentrosUtilidad;
                    if (!_CentrosUtilidad.Modificar())
                    {
                        _Transaccion.RollBack();
                        return lResultado = _CentrosUtilidad.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return lResultado = "Conexión inválida";
                }
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return lResultado;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                WELVAVEX.Mensajes.Metodos.Save_Msg(this, ex.Message, "CentrosUtilidad_Modificar ");
                return ex.Message;
            }
        }
        /// <summary>
        /// Metodo para eliminar Centros de Utilidad
        /// </summary>
        /// <param name="pConexion"></param>
        /// <param name="pID"></param>
        /// <returns></returns>
        public string CentrosUtilidad_Eliminar(string pConexion,
                                               int pID)
        {
            // Deletes by ID alone; an empty result means the delete was committed, any other text
            // is the reason it was not.
            try
            {
                _Transaccion.BeginTransaction();
                string lResultado = "";
                if (ValidarConexion(pConexion))
                {
                    _CentrosUtilidad = new WELVAVEX.Contabilidad.TCentrosUtilidad(_Transaccion.Conexion);
                    // Only the key field Cols.ID is set on the new table object before Eliminar is
                    // called.
                    _CentrosUtilidad.Cols.ID = pID;
                    if (!_CentrosUtilidad.Eliminar())
                    {
                        _Transaccion.RollBack();
                        return lResultado = _CentrosUtilidad.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return lResultado = "Conexión inválida";
                }
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return lResultado;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                WELVAVEX.Mensajes.Metodos.Save_Msg(this, ex.Message, "CentrosUtilidad_Eliminar ");
                return ex.Message;
            }
        }
        #endregion

        #region Metodos encapsulados CierreFiscal

        /// <summary>
        /// Metodo para retornar una única fila de Cierre Fiscal
        /// </summary>
        /// <param name="pConexion"></param>
        /// <param name="pEmpresa"></param>
        /// <param name="pPeriodoIni"></param>
        /// <param name="pcuenta"></param>
        /// <returns></returns>
        public TRegCierreFiscal CierreFiscal_Consulta(string pConexion,
                                                     int pEmpresa,
                                                     DateTime pPeriodoIni,
                                                     int pcuenta)
        {
            // Starts as a blank record, so when ListKey finds no row the caller gets a record with
            // no data and no MsgError. This differs from the invalid-connection and exception
            // cases, which set MsgError.
            TRegCierreFiscal lReg = new TRegCierreFiscal();
            try
            {
                _CierreFiscal = new WELVAVEX.Contabilidad.TCierreFiscal(_Transaccion.Conexion);
                if (ValidarConexion(pConexion))
                {
                    // The lookup key has three parts, company, period start and account number,
                    // and all three are set before ListKey runs.
                    _CierreFiscal = new WELVAVEX.Contabilidad.TCierreFiscal(_Transaccion.Conexion);
                    _CierreFiscal.Cols.Empresa = pEmpresa;
                    _CierreFiscal.Cols.PeriodoIni = pPeriodoIni;
                    _CierreFiscal.Cols.cuenta = pcuenta;
                    if (_CierreFiscal.ListKey())
                    {
                        // On a hit, the table object's loaded Cols becomes the result.
                        lReg = _CierreFiscal.Cols;
                    }
                }
                else
                {
                    lReg = new TRegCierreFiscal() { MsgError = "Conexión inválida" };
                }
                // Reads open no transaction here, so only the connection is closed before
                // returning.
                _Transaccion.Conexion.Close();
                return lReg;
            }
            catch (Exception ex)
            {
                // Exceptions become a record carrying the message, so callers check MsgError
                // instead of catching.
                lReg = new TRegCierreFiscal() { MsgError = ex.Message };
                WELVAVEX.Mensajes.Metodos.Save_Msg(this, ex.Message, "CierreFiscal_Consulta ");
                return lReg;
            }
        }

        /// <summary>
        /// Metodo para retornar una lista del año del cierre fiscal
        /// </summary>
        /// <param name="pConexion"></param>
        /// <param name="pParam"></param>
        /// <returns></returns>
        public List<TRegCierreFiscal> CierreFiscal_Listar(string pConexion,
                                                         ParamFilter pParam)
        {
            // Failure is reported inside the list as a single record with MsgError set. Callers
            // must look at the first element's MsgError before treating the list as data.
            List<TRegCierreFiscal> lLista = new List<TRegCierreFiscal>();
            try
            {
                if (ValidarConexion(pConexion))
                {
                    _CierreFiscal = new WELVAVEX.Contabilidad.TCierreFiscal(_Transaccion.Conexion);
                    // ParamFilter goes straight to the table object, which does the filtering;
                    // this method adds no conditions of its own.
                    if (_CierreFiscal.Listar(pParam))
                    {
                        // On success the table object's own ColsList is returned as the result.
                        lLista = _CierreFiscal.ColsList;
                    }
                    else
                    {
                        TRegCierreFiscal lReg = new TRegCierreFiscal() { MsgError = _CierreFiscal.MsgError };
                        lLista.Add(lReg);
                    }
                }
                else
                {
                    TRegCierreFiscal lReg = new TRegCierreFiscal() { MsgError = "Conexión inválida" };
                    lLista.Add(lReg);
                }
                _Transaccion.Conexion.Close();
                return lLista;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                TRegCierreFiscal lReg = new TRegCierreFiscal() { MsgError = ex.Message };
                lLista.Add(lReg);
                WELVAVEX.Mensajes.Metodos.Save_Msg(this, ex.Message, "CierreFiscal_Listar ");
                return lLista;
            }
        }

        /// <summary>
        /// Metodo para guardar Cierre Fiscal
        /// </summary>
        /// <param name="pConexion"></param>
        /// <param name="pCierreFiscal"></param>
        /// <returns></returns>
        public string CierreFiscal_Guardar(string pConexion,
                                          TRegCierreFiscal pCierreFiscal)
        {
            // The success result is the saved row's PeriodoIni formatted as yyyyMMdd, eight digits
            // for year, month and day, rather than a numeric ID. It is read from Cols after
            // Guardar, not from the argument.
            try
            {
                _Transaccion.BeginTransaction();
                string lResultado = "";
                if (ValidarConexion(pConexion))
                {
                    _CierreFiscal = new WELVAVEX.Contabilidad.TCierreFiscal(_Transaccion.Conexion);
                    _CierreFiscal.Cols = pCierreFiscal;
                    if (!_CierreFiscal.Guardar())
                    {
                        _Transaccion.RollBack();
                        return lResultado = _CierreFiscal.MsgError;
                    }
                    lResultado = string.Format("{0:yyyyMMdd}", _CierreFiscal.Cols.PeriodoIni);
                }
                else
                {
                    _Transaccion.RollBack();
                    return lResultado = "Conexión inválida";
                }
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return lResultado;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                WELVAVEX.Mensajes.Metodos.Save_Msg(this, ex.Message, "CierreFiscal_Guardar ");
                return ex.Message;
            }
        }

        /// <summary>
        /// Metodo para modificar Cierre Fiscal
        /// </summary>
        /// <param name="pConexion"></param>
        /// <param name="pCierreFiscal"></param>
        /// <returns></returns>
        public string CierreFiscal_Modificar(string pConexion,
                                            TRegCierreFiscal pCierreFiscal)
        {
            // Empty string means the change was committed; any other text is an error message and
            // the transaction was rolled back.
            try
            {
                _Transaccion.BeginTransaction();
                string lResultado = "";
                if (ValidarConexion(pConexion))
                {
                    _CierreFiscal = new WELVAVEX.Contabilidad.TCierreFiscal(_Transaccion.Conexion);
                    _CierreFiscal.Cols = pCierreFiscal;
                    if (!_CierreFiscal.Modificar())
                    {
                        _Transaccion.RollBack();
                        return lResultado = _CierreFiscal.MsgError; 
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return lResultado = "Conexión inválida";
                }
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return lResultado;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                WELVAVEX.Mensajes.Metodos.Save_Msg(this, ex.Message, "CierreFiscal_Modificar ");
                return ex.Message;
            }
        }

        /// <summary>
        /// Metodo para eliminar un Cierre Fiscal
        /// </summary>
        /// <param name="pConexion"></param>
        /// <param name="pEmpresa"></param>
        /// <param name="pPeriodoIni"></param>
        /// <param name="pcuenta"></param>
        /// <returns></returns>
        public string CierreFiscal_Eliminar(string pConexion,
                                           int pEmpresa,
                                           DateTime pPeriodoIni,
                                           int pcuenta)
        {
            // Deletes the row with the same three-part key used by CierreFiscal_Consulta: company,
            // period start and account.
            try
            {
                _Transaccion.BeginTransaction();
                string lResultado = "";
                if (ValidarConexion(pConexion))
                {
                    _CierreFiscal = new WELVAVEX.Contabilidad.TCierreFiscal(_Transaccion.Conexion);
                    _CierreFiscal.Cols.Empresa = pEmpresa;
                    _CierreFiscal.Cols.PeriodoIni = pPeriodoIni;
                    _CierreFiscal.Cols.cuenta = pcuenta;
                    if (!_CierreFiscal.Eliminar())
                    {
                        _Transaccion.RollBack();
                        return lResultado = _CierreFiscal.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return lResultado = "Conexión inválida";
                }
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return lResultado;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                WELVAVEX.Mensajes.Metodos.Save_Msg(this, ex.Message, "CierreFiscal_Eliminar ");
                return ex.Message;
            }
        }

        #endregion

        #region Metodos encapsulados de Contabilidad

        /// <summary>
        /// Método del proceso para aplicar utilidad a cuentas o centros de costos padre.
        /// </summary>
        /// <param name="pEmpresa"></param>
        /// <param name="pCuentaId"></param>
        /// <param name="pUtilidad"></param>
        public void Contabilidad_ActualizaUtilidad(int pEmpresa, int pCuentaId, decimal pUtilidad)
        {
            // Recursive walk up the account tree. It writes pUtilidad on the account pCuentaId,
            // finds the parent account by code and repeats, and an ID of 0 stops it. _Catalogo is
            // used without being constructed here, so it must already be bound to the open
            // connection, as Contabilidad_CerrarPeriodo does before calling.
            if (pCuentaId != 0)
            {
                _Catalogo.Cols.ID = pCuentaId;
                _Catalogo.Cols.Empresa = pEmpresa;
                // The amount is passed in Cols.Total; ActualizaUtilidad decides how it is applied
                // to the stored row.
                _Catalogo.Cols.Total = pUtilidad;
                if (!_Catalogo.ActualizaUtilidad())
                {
                    throw new Exception(_Catalogo.MsgError);
                }
                // The row is reloaded by ID after the update because its account code in
                // Cols.Cuenta is needed to derive the parent.
                if (!_Catalogo.ListKey())
                {
                    throw new Exception(_Catalogo.MsgError);
                }
                // PadreCta turns the account code into its parent's code, and ListKeyCuenta then
                // looks the parent row up by that code.
                var lPadre = _Catalogo.PadreCta(_Catalogo.Cols.Cuenta);
                _Catalogo.Cols.Cuenta = lPadre;
                if (!_Catalogo.ListKeyCuenta())
                {
                    // No parent row means the top of the tree was reached; ID 0 makes the next
                    // call return at once.
                    _Catalogo.Cols.ID = 0;
                }
                // Example: account 40 whose parent is account 10, with no parent above 10, gives
                // the calls (40), (10) and (0). Accounts 40 and 10 each get one update.
                Contabilidad_ActualizaUtilidad(pEmpresa, _Catalogo.Cols.ID, pUtilidad);
            }
        }

        /// <summary>
        /// Método del proceso para aplicar utilidad a cuentas o centros de costos padre.
        /// </summary>
        /// <param name="pEmpresa"></param>
        /// <param name="pCuentaId"></param>
        /// <param name="pIdCC"></param>
        /// <param name="pUtilidad"></param>
        public void Contabilidad_ActualizaUtilidadxCentroCosto(int pEmpresa, int pCuentaId, int pIdCC, decimal pUtilidad)
        {
            string lCadena = "";//Cuenta
            string lPadre;//Cuenta
            int lId = 0;//Cuenta
            string lCentroC = "";//Centro Costo
            string lPadreCentro;//Centro Costo
            int lIdCentro = 0;//Centro Costo
            // Two-level recursion. For a given account it first walks the cost-center chain, then
            // calls itself for the parent account with the original center. Account ID 0 stops a
            // branch, and center ID 0 skips the pair update and the center walk, leaving only the
            // account climb.
            if (pCuentaId != 0)
            {
                if (pIdCC != 0)
                {
                    // Writes pUtilidad into the row for this account and center pair through
                    // Cols.Monto.
                    _CatalogoXCentroCosto.Cols.ID = pCuentaId;
                    _CatalogoXCentroCosto.Cols.Centro_Costo = pIdCC;
                    _CatalogoXCentroCosto.Cols.Monto = pUtilidad;
                    if (!_CatalogoXCentroCosto.ActualizaUtilidad())
                    {
                        throw new Exception(_CatalogoXCentroCosto.MsgError);
                    }
                    _CentroCosto.Cols.Empresa = pEmpresa;
                    // The cost-center table keeps its ID as a string, so the integer is converted
                    // to text here and back to an integer after the parent lookup.
                    _CentroCosto.Cols.ID = pIdCC.ToString();
                    _CentroCosto.ListKey();
                    lCentroC = _CentroCosto.Cols.Centro_Costo;
                    // Center codes go through the same _Catalogo.PadreCta used for account codes
                    // to get the parent center's code.
                    lPadreCentro = _Catalogo.PadreCta(lCentroC);
                    _CentroCosto.Cols.Centro_Costo = lPadreCentro;
                    _CentroCosto.ListKeyCentroCosto();
                    // The parent center's ID is read from Cols.ID after ListKeyCentroCosto, and
                    // the center climb stops when that value converts to 0.
                    lIdCentro = Convert.ToInt32(_CentroCosto.Cols.ID);
                    // Recursing with the same account and the parent center reaches the centers
                    // above pIdCC for this account before the account climb below runs. Example:
                    // account 40 with no parent and center 7 under center 3, with nothing above 3,
                    // updates pair 40/7 and then 40/3.
                    Contabilidad_ActualizaUtilidadxCentroCosto(pEmpresa, pCuentaId, lIdCentro, pUtilidad);
                }
                _Catalogo.Cols.ID = pCuentaId;
                _Catalogo.Cols.Empresa = pEmpresa;
                // From here the account climb mirrors Contabilidad_ActualizaUtilidad, except that
                // no catalog total is written; only the account and center pair rows are updated.
                if (!_Catalogo.ListKey())
                {
                    throw new Exception(_Catalogo.MsgError);
                }
                lCadena = _Catalogo.Cols.Cuenta;
                lPadre = _Catalogo.PadreCta(_Catalogo.Cols.Cuenta);
                _Catalogo.Cols.Cuenta = lPadre;
                if (!_Catalogo.ListKeyCuenta())
                {
                    // A missing parent account sets ID 0, which ends this branch when it is passed
                    // to the next call.
                    _Catalogo.Cols.ID = 0;
                }
                lId = _Catalogo.Cols.ID;
                Contabilidad_ActualizaUtilidadxCentroCosto(pEmpresa, lId, pIdCC, pUtilidad);
            }
        }
        /// <summary>
        /// Metodo para realizar el cierre mensual
        /// </summary>
        /// <param name="pConexion"></param>
        /// <param name="pEmpresa"></param>
        /// <param name="pUsuario"></param>
        /// <returns></returns>
        public string Contabilidad_CerrarMes(string pConexion, int pEmpresa, string pUsuario)
        {
            // The three table objects are bound to _Transaccion.Conexion before BeginTransaction
            // is called and then do their work inside that transaction.
            _Empresas = new TEmpresas(_Transaccion.Conexion);
            _Audit = new TAudit(_Transaccion.Conexion);
            _MesesCerrados = new TMesesCerrados(_Transaccion.Conexion);
            try
            {
                // Closes the company's current month. It checks that nothing is pending for that
                // month, records an audit row and a closed-month row, and moves the company's
                // working period to the first day of the next month, all in one transaction.
                _Transaccion.BeginTransaction();
                string lResultado = "";
                if (ValidarConexion(pConexion))
                {
                    TRegEmpresas lEmpresa = new TRegEmpresas();
                    // _Empresas.ListKey returns the record itself, not a flag. A non-empty
                    // MsgError, with null counted as empty, means the lookup failed and aborts the
                    // close.
                    lEmpresa = _Empresas.ListKey(pEmpresa);
                    if ((lEmpresa.MsgError != null ? lEmpresa.MsgError : "") != "")
                    {
                        throw new Exception(lEmpresa.MsgError);
                    }
                    // Both pending checks run before anything is written, so a refused close
                    // leaves no audit or closed-month row behind.
                    if (HayAsientosSinAplicar(lEmpresa))
                    {
                        throw new Exception("Aún hay asientos sin aplicar en el mes que desea cerrar. Por favor aplíquelos o anúlelos antes de continuar");
                    }
                    if (HayAsientosInterfaz(pEmpresa, lEmpresa.Periodo))
                    {
                        throw new Exception("Aún hay asientos en la interfaz en el mes que desea cerrar. Por favor importelos y aplíquelos o anúlelos antes de continuar");
                    }
                    _Audit.Cols.Type = "I";
                    _Audit.Cols.TableName = "Cierre_Mensual";
                    _Audit.Cols.PrimaryKeyField = "Empresa|Fecha";
                    _Audit.Cols.FieldName = String.Format("{0}|{1:ddMMyyyy}", pEmpresa, lEmpresa.Periodo);
                    _Audit.Cols.EsProceso = true;
                    // Failures inside the valid-connection branch are raised as exceptions so that
                    // the single catch block rolls back every write made so far.
                    if (!_Audit.Guardar())
                    {
                        throw new Exception(_Audit.MsgError);
                    }
                    _MesesCerrados.Cols.Empresa = pEmpresa;
                    _MesesCerrados.Cols.Periodo = lEmpresa.Periodo;
                    _MesesCerrados.Cols.Usuario = pUsuario;
                    // Close date and last-modification time both take the clock at this moment.
                    _MesesCerrados.Cols.Fecha_Cierre = System.DateTime.Now;
                    _MesesCerrados.Cols.Ultima_Modificacion = System.DateTime.Now;
                    if (!_MesesCerrados.Guardar())
                    {
                        throw new Exception(_MesesCerrados.MsgError);
                    }
                    // Month 12 rolls over to January of the next year; any other month advances by
                    // one, and the day is always set to 1. Month 5 of year N becomes month 6, day
                    // 1, of year N, and month 12 becomes month 1, day 1, of year N+1.
                    if (lEmpresa.Periodo.Month == 12)
                    {
                        lEmpresa.Periodo = new DateTime(lEmpresa.Periodo.Year + 1, 1, 1);
                    }
                    else
                    {
                        lEmpresa.Periodo = new DateTime(lEmpresa.Periodo.Year, lEmpresa.Periodo.Month + 1, 1);
                    }

                    // The advanced period is saved last, so it moves only if the audit and
                    // closed-month rows were written.
                    if (!_Empresas.Modificar(lEmpresa))
                    {
                        throw new Exception(_Empresas.MsgError);
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return lResultado = "Conexión inválida";
                }
                // The success result of the monthly close is an empty string.
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return lResultado;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                WELVAVEX.Mensajes.Metodos.Save_Msg(this, ex.Message, "Contabilidad_CerrarMes ");
                return ex.Message;
            }
        }

        /// <summary>
        /// Metodo para realizar el cierre del periodo
        /// </summary>
        /// <param name="pConexion"></param>
        /// <param name="pEmpresa"></param>
        /// <param name="pUsuario"></param>
        /// <returns></returns>
        public string Contabilidad_CerrarPeriodo(string pConexion, int pEmpresa, string pUsuario)
        {
            // Every table object used by the fiscal close is bound to the same connection first.
            // Contabilidad_GenerarAsientoCierre, Contabilidad_ActualizaUtilidad and
            // Contabilidad_ActualizaUtilidadxCentroCosto all rely on these fields being ready.
            _Empresas = new TEmpresas(_Transaccion.Conexion);
            _Audit = new TAudit(_Transaccion.Conexion);
            _CierreFiscal = new TCierreFiscal(_Transaccion.Conexion);
            _CatalogoHist = new TCatalogoHist(_Transaccion.Conexion);
            _PresupuestoHist = new TPresupuestoHist(_Transaccion.Conexion);
            _CatalogoxCentroCostoHist = new TCatalogoxCentroCostoHist(_Transaccion.Conexion);
            _CatalogoXCentroCosto = new TCatalogoXCentroCosto(_Transaccion.Conexion);
            _Catalogo = new TCatalogo(_Transaccion.Conexion);
            _CentroCosto = new TCentroCosto(_Transaccion.Conexion);
            try
            {
                _Transaccion.BeginTransaction();
                string lResultado = "";
                // Holds the total from the closing-entry step until the profit roll-up at the end.
                decimal lUtilidad = 0;
                if (ValidarConexion(pConexion))
                {
                    TRegEmpresas lEmpresa = new TRegEmpresas();
                    // Same record lookup as the monthly close; a non-empty MsgError aborts before
                    // any validation or write.
                    lEmpresa = _Empresas.ListKey(pEmpresa);
                    if ((lEmpresa.MsgError != null ? lEmpresa.MsgError : "") != "")
                    {
                        throw new Exception(lEmpresa.MsgError);
                    }
                    // Verificar parametrización de cuenta de pérdidas y ganancias.
                    if (lEmpresa.PerdGanan != 0)
                    {
                        // Verificar parametrización de centro de costo de pérdidas y ganancias.
                        if (lEmpresa.PerdGananCC == 0)
                        {
                            // A profit-and-loss account alone is not enough, because the
                            // center-level roll-up needs PerdGananCC as its starting center.
                            throw new Exception("Es necesario parametrizar el centro de costo de Pérdidas y Ganancias en el mantenimiento de empresas");
                        }
                        // Sólo puede cerrarse el período fiscal si el periodo contable ha finalizado.
                        if (lEmpresa.Periodo < lEmpresa.FinPeriodo)
                        {
                            // Together with the equality check below, the close is allowed only
                            // when the monthly Periodo is strictly after FinPeriodo. That happens
                            // once Contabilidad_CerrarMes has advanced Periodo past the fiscal
                            // year's last month.
                            throw new Exception("No se puede hacer un cierre fiscal de un periodo que no ha finalizado.");
                        }
                        // Sólo puede cerrarse el período fiscal si no se está en el periodo actual
                        if (lEmpresa.Periodo == lEmpresa.FinPeriodo)
                        {
                            throw new Exception("Antes de hacer el cierre fiscal, debe cerrar el mes en curso.");
                        }

                        _Audit.Cols.Type = "I";
                        _Audit.Cols.TableName = "Cierre_Fiscal";
                        _Audit.Cols.PrimaryKeyField = "Empresa|Fecha";
                        // The audit key uses InicioPeriodo, the start of the fiscal year being
                        // closed, not the monthly Periodo used by the monthly close.
                        _Audit.Cols.FieldName = String.Format("{0}|{1:ddMMyyyy}", pEmpresa, lEmpresa.InicioPeriodo);
                        _Audit.Cols.EsProceso = true;
                        if (!_Audit.Guardar())
                        {
                            throw new Exception(_Audit.MsgError);
                        }
                        // CuentasIngresosGastos must run before Contabilidad_GenerarAsientoCierre,
                        // which reads its rows from _Catalogo.ColsList.
                        _Catalogo.Cols.Empresa = pEmpresa;
                        //llena el periodo actual de cuentas de ingreso y gasto
                        if (!_Catalogo.CuentasIngresosGastos())
                        {
                            throw new Exception(_Catalogo.MsgError);
                        }
                        // The returned figure is the sum of the monthly balances of detail
                        // accounts, kept in lUtilidad for the final roll-up.
                        lUtilidad = Contabilidad_GenerarAsientoCierre(lEmpresa);
                        //Se inicializa luego de tomar la utilidad para no perder el saldo en las cuentas
                        // Se obtiene el Fin del Periodo del Catálogo y del Centro de Costo 
                        // primero atraves del Periodo Inicial que se genero en el cierreFiscal obtener los demas.
                        var lFinPeriodo = ObtenerFinPeriodo(lEmpresa.InicioPeriodo);
                        // The three history copies share company, InicioPeriodo and lFinPeriodo,
                        // so the catalog, budget and per-center snapshots of one fiscal year carry
                        // the same date range.
                        _CatalogoHist.Cols.Empresa = lEmpresa.ID;
                        _CatalogoHist.Cols.InicioPeriodo = lEmpresa.InicioPeriodo;
                        _CatalogoHist.Cols.FinPeriodo = lFinPeriodo;
                        if (!_CatalogoHist.GuardarDesdeCatalogo())
                        {
                            throw new Exception(_CatalogoHist.MsgError);
                        }
                        _PresupuestoHist.Cols.Empresa = lEmpresa.ID;
                        _PresupuestoHist.Cols.InicioPeriodo = lEmpresa.InicioPeriodo;
                        _PresupuestoHist.Cols.FinPeriodo = lFinPeriodo;
                        if (!_PresupuestoHist.GuardarDesdePresupuesto())
                        {
                            throw new Exception(_PresupuestoHist.MsgError);
                        }
                        _CatalogoxCentroCostoHist.Cols.Empresa = lEmpresa.ID;
                        _CatalogoxCentroCostoHist.Cols.InicioPeriodo = lEmpresa.InicioPeriodo;
                        _CatalogoxCentroCostoHist.Cols.FinPeriodo = lFinPeriodo;
                        if (!_CatalogoxCentroCostoHist.GuardarDesdeCentroCosto())
                        {
                            throw new Exception(_CatalogoxCentroCostoHist.MsgError);
                        }
                        //Cambiar el periodo en el que se trabaja a el que seguira
                        //Se vuelve a inicializar el Catalogo_x_Centro_Costo 
                        _CatalogoXCentroCosto.Cols.Empresa = pEmpresa;
                        // InicializarCatalogo runs after the per-center snapshot has been saved,
                        // so the snapshot holds the values from before the reset.
                        if (!_CatalogoXCentroCosto.InicializarCatalogo())
                        {
                            throw new Exception(_CatalogoXCentroCosto.MsgError);
                        }
                        //Se aumenta el periodo anual
                        lEmpresa.InicioPeriodo = lEmpresa.InicioPeriodo.AddYears(1);
                        // The year start advanced by AddYears(1) is saved together with this fixed
                        // user name through ModificarLimitePeriodo.
                        lEmpresa.Usuario_Modifica = "cierrefiscal";
                        if (!_Empresas.ModificarLimitePeriodo(lEmpresa))
                        {
                            throw new Exception(_Empresas.MsgError);
                        }
                        _Catalogo.Cols.Empresa = pEmpresa;
                        // Saldo_00 of 0 is passed to ActualizaCuentasIngresosGastos for the
                        // catalog, and the same is done next for the per-center table.
                        _Catalogo.Cols.Saldo_00 = 0.0M;
                        if (!_Catalogo.ActualizaCuentasIngresosGastos())
                        {
                            throw new Exception(_Catalogo.MsgError);
                        }
                        _CatalogoXCentroCosto.Cols.Empresa = pEmpresa;
                        _CatalogoXCentroCosto.Cols.Saldo_00 = 0.0M;
                        if (!_CatalogoXCentroCosto.ActualizaCuentasIngresosGastos())
                        {
                            throw new Exception(_CatalogoXCentroCosto.MsgError);
                        }
                        // The roll-up runs after the zeroing steps, so the profit pushed into the
                        // profit-and-loss account and its parents is not touched by them. The
                        // account-only walk runs before the per-center walk.
                        Contabilidad_ActualizaUtilidad(pEmpresa, lEmpresa.PerdGanan, lUtilidad);
                        Contabilidad_ActualizaUtilidadxCentroCosto(pEmpresa, lEmpresa.PerdGanan, lEmpresa.PerdGananCC, lUtilidad);
                    }
                    else
                    {
                        // Without a profit-and-loss account nothing is written, since this branch
                        // is reached before the audit row.
                        throw new Exception("Es necesario parametrizar la cuenta contable de Pérdidas y Ganancias en el mantenimiento de empresas");
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return lResultado = "Conexión inválida";
                }
                // The fiscal close commits all its steps together; any exception above rolls back
                // every history copy, reset and roll-up.
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return lResultado;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                WELVAVEX.Mensajes.Metodos.Save_Msg(this, ex.Message, "Contabilidad_CerrarPeriodo ");
                return ex.Message;
            }
        }

        /// <summary>
        /// Método del proceso de genera un asiento de cierre fiscal a partir de los saldos del catálogo
        /// </summary>
        /// <param name="pEmpresa"></param>
        private decimal Contabilidad_GenerarAsientoCierre(TRegEmpresas pEmpresa)
        {
            // Sums Saldo_01 through Saldo_12 of each row in _Catalogo.ColsList that CuentaDetalle
            // accepts for the company. It then has the fiscal-close table save its rows from the
            // catalog and returns the sum. It depends on _Catalogo.ColsList and _CierreFiscal
            // having been prepared by Contabilidad_CerrarPeriodo.
            decimal lTotalActivo = 0;
            decimal lTotalPasivoYCapital = 0;           
            var lFinPeriodo = ObtenerFinPeriodo(pEmpresa.InicioPeriodo);
            foreach (TRegCatalogo lReg in _Catalogo.ColsList)
            {
                // Passing the row's Padres lets CuentaDetalle judge it by its place in the tree;
                // rows it rejects add nothing to the total.
                if (_Catalogo.CuentaDetalle(pEmpresa.ID, lReg.ID, lReg.Padres))
                {
                    // Example: a detail row with Saldo_01 of 100, Saldo_02 of -40 and the other
                    // ten months at 0 adds 60 to the total.
                    lTotalActivo = lTotalActivo + lReg.Saldo_01 + lReg.Saldo_02 + lReg.Saldo_03 + lReg.Saldo_04 + lReg.Saldo_05 + lReg.Saldo_06 +
                                                  lReg.Saldo_07 + lReg.Saldo_08 + lReg.Saldo_09 + lReg.Saldo_10 + lReg.Saldo_11 + lReg.Saldo_12;
                }
            }
            _CierreFiscal.Cols.Empresa = pEmpresa.ID;
            _CierreFiscal.Cols.PeriodoIni = pEmpresa.InicioPeriodo;
            // The fiscal-close rows are written for company and InicioPeriodo, the same key parts
            // CierreFiscal_Consulta uses together with an account number.
            if (!_CierreFiscal.GuardarDesdeCatalogo())
            {
                throw new Exception(_CierreFiscal.MsgError);
            }
            // The accumulator starts at 0, so the returned value equals the detail sum.
            lTotalPasivoYCapital = lTotalPasivoYCapital + lTotalActivo;
            return lTotalPasivoYCapital;
        }

        /// <summary>
        /// Metodo para retornar una única fila de Contabilidad
        /// </summary>
        /// <param name="pConexion"></param>
        /// <param name="pEmpresa"></param>
        /// <param name="pNombre"></param>
        /// <param name="pInicio"></param>
        /// <returns></returns>
        public TRegContabilidad Contabilidad_ObtenerContadorAsiento(string pConexion,
                                                                    int pEmpresa,
                                                                    string pNombre,
                                                                    DateTime pInicio)
        {
            // Returns the record from ObtenerSiguienteContadorAsiento for counter pNombre, company
            // pEmpresa and start date pInicio. No transaction is opened here, so only the
            // connection is closed afterwards.
            TRegContabilidad lReg = new TRegContabilidad();
            try
            {
                _Contabilidad = new WELVAVEX.Contabilidad.TContabilidad(_Transaccion.Conexion);
                if (ValidarConexion(pConexion))
                {
                    _Contabilidad.Cols.Nombre = pNombre;
                    _Contabilidad.Cols.Empresa = pEmpresa;
                    _Contabilidad.Cols.Inicio = pInicio;
                    // The record the table object returns is passed through unchanged, including
                    // any MsgError it carries.
                    lReg = _Contabilidad.ObtenerSiguienteContadorAsiento();
                }
                else
                {
                    lReg = new TRegContabilidad() { MsgError = "Conexión inválida" };
                }
                _Transaccion.Conexion.Close();
                return lReg;
            }
            catch (Exception ex)
            {
                lReg = new TRegContabilidad() { MsgError = ex.Message };
                WELVAVEX.Mensajes.Metodos.Save_Msg(this, ex.Message, "Contabilidad_ObtenerContadorAsiento");
                return lReg;
            }
        }
        #endregion
        
        #region Metodos encapsulados Contadores

        /// <summary>
        /// Metodo para retornar una única fila de Contadores
        /// </summary>
        /// <param name="pConexion"></param>
        /// <param name="pEmpresa"></param>
        /// <param name="pInicioPeriodo"></param>
        /// <param name="pNombre"></param>
        /// <returns></returns>
        public TRegContadores Contadores_Consulta(string pConexion,
                                                 int pEmpresa,
                                                 DateTime pInicioPeriodo,
                                                 string pNombre)
        {
            // The key is company, period start and counter name. A miss returns a blank record
            // with no MsgError, while an invalid connection or exception sets MsgError.
            TRegContadores lReg = new TRegContadores();
            try
            {
                _Contadores = new WELVAVEX.Contabilidad.TContadores(_Transaccion.Conexion);
                if (ValidarConexion(pConexion))
                {
                    _Contadores = new WELVAVEX.Contabilidad.TContadores(_Transaccion.Conexion);
                    _Contadores.Cols.Empresa = pEmpresa;
                    _Contadores.Cols.InicioPeriodo = pInicioPeriodo;
                    _Contadores.Cols.Nombre = pNombre;
                    if (_Contadores.ListKey())
                    {
                        lReg = _Contadores.Cols;
                    }
                }
                else
                {
                    lReg = new TRegContadores() { MsgError = "Conexión inválida" };
                }
                _Transaccion.Conexion.Close();
                return lReg;
            }
            catch (Exception ex)
            {
                lReg = new TRegContadores() { MsgError = ex.Message };
                WELVAVEX.Mensajes.Metodos.Save_Msg(this, ex.Message, "Contadores_Consulta ");
                return lReg;
            }
        }

        /// <summary>
        /// Metodo para retornar una lista de contadores
        /// </summary>
        /// <param name="pConexion"></param>
        /// <param name="pParam"></param>
        /// <returns></returns>
        public List<TRegContadores> Contadores_Listar(string pConexion,
                                                     ParamFilter pParam)
        {
            // Same shape as CierreFiscal_Listar: a failure comes back as a one-element list whose
            // only record has MsgError set.
            List<TRegContadores> lLista = new List<TRegContadores>();
            try
            {
                if (ValidarConexion(pConexion))
                {
                    _Contadores = new WELVAVEX.Contabilidad.TContadores(_Transaccion.Conexion);
                    if (_Contadores.Listar(pParam))
                    {
                        lLista = _Contadores.ColsList;
                    }
                    else
                    {
                        TRegContadores lReg = new TRegContadores() { MsgError = _Contadores.MsgError };
                        lLista.Add(lReg);
                    }
                }
                else
                {
                    TRegContadores lReg = new TRegContadores() { MsgError = "Conexión inválida" };
                    lLista.Add(lReg);
                }
                _Transaccion.Conexion.Close();
                return lLista;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                TRegContadores lReg = new TRegContadores() { MsgError = ex.Message };
                lLista.Add(lReg);
                WELVAVEX.Mensajes.Metodos.Save_Msg(this, ex.Message, "Contadores_Listar ");
                return lLista;
            }
        }

        /// <summary>
        /// Metodo para guardar Contadores
        /// </summary>
        /// <param name="pConexion"></param>
        /// <param name="pContadores"></param>
        /// <returns></returns>
        public string Contadores_Guardar(string pConexion,
                                        TRegContadores pContadores)
        {
            // The success result is the saved counter's value field as text, read back from Cols
            // after Guardar, so callers must tell it apart from an error text by content.
            try
            {
                _Transaccion.BeginTransaction();
                string lResultado = "";
                if (ValidarConexion(pConexion))
                {
                    _Contadores = new WELVAVEX.Contabilidad.TContadores(_Transaccion.Conexion);
                    _Contadores.Cols = pContadores;
                    if (!_Contadores.Guardar())
                    {
                        _Transaccion.RollBack();
                        return lResultado = _Contadores.MsgError;
                    }
                    lResultado = _Contadores.Cols.value.ToString();
                }
                else
                {
                    _Transaccion.RollBack();
                    return lResultado = "Conexión inválida";
                }
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return lResultado;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                WELVAVEX.Mensajes.Metodos.Save_Msg(this, ex.Message, "Contadores_Guardar ");
                return ex.Message;
            }
        }

        /// <summary>
        /// Metodo para modificar Contadores
        /// </summary>
        /// <param name="pConexion"></param>
        /// <param name="pContadores"></param>
        /// <returns></returns>
        public string Contadores_Modificar(string pConexion,
                                          TRegContadores pContadores)
        {
            // An empty string means the change was committed; any other text is an error and the
            // transaction was rolled back.
            try
            {
                _Transaccion.BeginTransaction();
                string lResultado = "";
                if (ValidarConexion(pConexion))
                {
                    _Contadores = new WELVAVEX.Contabilidad.TContadores(_Transaccion.Conexion);
                    _Contadores.Cols = pContadores;
                    if (!_Contadores.Modificar())
                    {
                        _Transaccion.RollBack();
                        return lResultado = _Contadores.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return lResultado = "Conexión inválida";
                }
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return lResultado;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                WELVAVEX.Mensajes.Metodos.Save_Msg(this, ex.Message, "Contadores_Modificar ");
                return ex.Message;
            }
        }

        /// <summary>
        /// Metodo para eliminar un contador
        /// </summary>
        /// <param name="pConexion"></param>
        /// <param name="pEmpresa"></param>
        /// <param name="pInicioPeriodo"></param>
        /// <param name="pNombre"></param>
        /// <returns></returns>
        public string Contadores_Eliminar(string pConexion,
                                         int pEmpresa,
                                         DateTime pInicioPeriodo,
                                         string pNombre)
        {
            // Deletes by the same company, period start and counter name key that
            // Contadores_Consulta reads by.
            try
            {
                _Transaccion.BeginTransaction();
                string lResultado = "";
                if (ValidarConexion(pConexion))
                {
                    _Contadores = new WELVAVEX.Contabilidad.TContadores(_Transaccion.Conexion);
                    _Contadores.Cols.Empresa = pEmpresa;
                    _Contadores.Cols.InicioPeriodo = pInicioPeriodo;
                    _Contadores.Cols.Nombre = pNombre;
                    if (!_Contadores.Eliminar())
                    {
                        _Transaccion.RollBack();
                        return lResultado = _Contadores.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return lResultado = "Conexión inválida";
                }
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return lResultado;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                WELVAVEX.Mensajes.Metodos.Save_Msg(this, ex.Message, "Contadores_Eliminar ");
                return ex.Message;
            }
        }
        #endregion

        /// <summary>
        /// The base class receives the two GalvoVel values as given; the body clears MsgErrores and
        /// sets LDFASLogoCorreos to a site-relative image path.
        /// </summary>
        public TContabilidad() : base(GalvoVel.Contabilidad, GalvoVel.Planillas)
        {
            MsgErrores = "";
            LDFASLogoCorreos = "/Shared/images/LDFAS-logocorreos.png";
        }

        #region Metodos encapsulados DetalleCentroCostos
        
        /// <summary>
        /// Metodo para retornar una única fila de DetalleCentroCostos
        /// </summary>
        /// <param name="pConexion"></param>
        /// <param name="pCentro"></param>
        /// <param name="pCuenta"></param>
        /// <returns></returns>
        public TRegDetalleCentroCostos DetalleCentroCostos_Consulta(string pConexion,
                                                                    int pCentro,
                                                                    int pCuenta)
        {
            // Looks a row up by center and account. A miss yields a blank record with no MsgError,
            // while an invalid connection or exception sets MsgError.
            TRegDetalleCentroCostos lReg = new TRegDetalleCentroCostos();
            try
            {
                _DetalleCentroCostos = new WELVAVEX.Contabilidad.TDetalleCentroCostos(_Transaccion.Conexion);
                if (ValidarConexion(pConexion))
                {
                    _DetalleCentroCostos = new WELVAVEX.Contabilidad.TDetalleCentroCostos(_Transaccion.Conexion);
                    _DetalleCentroCostos.Cols.Centro = pCentro;
                    _DetalleCentroCostos.Cols.Cuenta = pCuenta;
                    // Both key fields are set before ListKey, and on a hit the loaded Cols is
                    // returned as the result.
                    if (_DetalleCentroCostos.ListKey())
                    {
                        lReg = _DetalleCentroCostos.Cols;
                    }
                }
                else
                {
                    lReg = new TRegDetalleCentroCostos() { MsgError = "Conexión inválida" };
                }
                _Transaccion.Conexion.Close();
                return lReg;
            }
            catch (Exception ex)
            {
                lReg = new TRegDetalleCentroCostos() { MsgError = ex.Message };
                WELVAVEX.Mensajes.Metodos.Save_Msg(this, ex.Message, "DetalleCentroCostos_Consulta ");
                return lReg;
            }
        }
        #endregion
    }
}
