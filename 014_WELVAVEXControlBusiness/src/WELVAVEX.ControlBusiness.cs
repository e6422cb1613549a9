/*
 * Exposes the bank module's operations as business-layer calls. Closings (cierres) and bank
 * accounts get query, list, insert, update and delete methods, and payroll checks and notes are
 * copied into the bank interface tables. Each method validates the caller's connection argument
 * with the inherited ValidarConexion before reading or writing. Data-access objects from
 * WELVAVEX.Bancos and WELVAVEX.Planillas are all built on the inherited _Transaccion.Conexion, so
 * every write in one call shares one transaction. Writers call BeginTransaction first, then Commit
 * and close the connection on success, or RollBack on any failed step or caught exception.
 * Failures are reported rather than thrown: readers put the text in a record's MsgError, writers
 * return it as their string result, and caught exceptions are also logged through
 * Metodos.Save_Msg.
 */
using WELVAVEX.AccesoTablas;
using WELVAVEX.Bancos;
using WELVAVEX.Contabilidad;
using WELVAVEX.Mensajes;
using WELVAVEX.Seguridad;
using System;
using System.Collections.Generic;



namespace WELVAVEX.ControlBusiness
{
    /// <summary>
    /// Business facade over the bank tables that inherits its transaction object, connection check
    /// and base setup from TControlBusiness. Public methods share the private data-access fields
    /// below. Each call replaces the fields it uses with new instances, so after a call they hold
    /// only that call's rows.
    /// </summary>
    public class TBancos : TControlBusiness
    {
        #region "Variables Globales."
        /// <summary>
        /// Data-access objects for bank and payroll tables. Methods assign these fields just before
        /// use and never read them from an earlier call. Each one exposes Cols for the current row,
        /// ColsList for list results, and MsgError when its operation returns false.
        /// </summary>
        WELVAVEX.Bancos.TCBCierres _CBCierres;
        WELVAVEX.Bancos.TCBCuentas _CBCuentas;
        WELVAVEX.Bancos.TCBInterfazAuxiliares _CBInterfazAux;
        WELVAVEX.Bancos.TCBDetalleInterfazAuxiliares _CBDeTInterfazAux;
        WELVAVEX.Bancos.TCBDepositos _CBDeposito;
        WELVAVEX.Bancos.TCBInterfazNotas _CBNotasAux;
        WELVAVEX.Bancos.TCBInterfazNotasDetalle _CBDetNotasAux;
        WELVAVEX.Planillas.TAuditoria _Auditoria;
        WELVAVEX.Planillas.TPLChequesGen _ChequeGen;
        WELVAVEX.Planillas.TPLChequesGenDetalle _DetCheque;
        WELVAVEX.Planillas.TTipoPlanilla _TipoPlanilla;        
        WELVAVEX.Planillas.TPLNotasGen _NotasGen;
        WELVAVEX.Planillas.TPLNotasGenDetalle _DetNotas;
        public string MsgErrores { get; set; }
        public string MIDEMEXLogoCorreos { get; set; }
        #endregion
        #region "Constructor."
        /// <summary>
        /// Passes the bank and payroll module identifiers to the base constructor. It then starts
        /// MsgErrores empty and sets the logo property to a site-relative image path.
        /// </summary>
        public TBancos()
            : base(GalvoVel.Bancos, GalvoVel.Planillas)
        {
            MsgErrores = "";
            MIDEMEXLogoCorreos = "/Shared/images/MIDEMEX-logocorreos.png";
        }
        #endregion

        #region "Cierres de Bancos"
        /// <summary>
        /// Reads one closing by its composite key of company, date and type. It returns the loaded
        /// record, an empty record when nothing matches, or a record whose only meaningful field is
        /// MsgError. It does not begin a transaction, because it only reads.
        /// </summary>
        public TRegCierres Cierres_Consulta(string pConexion, int pempresa,
                                            DateTime pfecha, string ptipo)
        {
            TRegCierres Cierres = new TRegCierres();

            try
            {

                _CBCierres = new TCBCierres(_Transaccion.Conexion);
                if (ValidarConexion(pConexion))
                {
                    _CBCierres = new TCBCierres(_Transaccion.Conexion);
                    // These three columns form the lookup key that ListKey uses. The remaining
                    // Cols fields are filled by ListKey when a row is found.
                    _CBCierres.Cols.empresa = pempresa;
                    _CBCierres.Cols.fecha = pfecha;
                    _CBCierres.Cols.tipo = ptipo;
                    // When ListKey returns false, the empty TRegCierres created at the top is
                    // returned unchanged, with MsgError not set. Callers therefore see a blank
                    // record rather than an error.
                    if (_CBCierres.ListKey())
                    {
                        Cierres = _CBCierres.Cols;
                    }
                }
                else
                {
                    Cierres = new TRegCierres() { MsgError = "Conexión inválida" };
                }
                // The connection is closed on both the valid and the invalid branch before
                // returning. The catch path below does not reach this line.
                _Transaccion.Conexion.Close();
                return Cierres;
            }
            catch (Exception ex)
            {
                // Any exception is turned into a fresh record carrying the exception text. It is
                // also logged under this method's label, so callers never receive the exception
                // itself.
                Cierres = new TRegCierres() { MsgError = ex.Message };
                Metodos.Save_Msg(this, ex.Message, "Cierres_Consulta ");
                return Cierres;
            }
        }
        /// <summary>
        /// Lists closings that match the filter. Errors are returned in-band: the list then holds a
        /// single TRegCierres whose MsgError is set, so callers must inspect the first element's
        /// MsgError before treating the list as data.
        /// </summary>
        public List<TRegCierres> Cierres_Listar(string pConexion, ParamFilter pParam)
        {
            List<TRegCierres> Cierres = new List<TRegCierres>();
            try
            {
                if (ValidarConexion(pConexion))
                {

                    _CBCierres = new TCBCierres(_Transaccion.Conexion);
                    if (_CBCierres.Listar(pParam))
                    {
                        // On success the data-access object's own list is returned, replacing the
                        // empty list created above.
                        Cierres = _CBCierres.ColsList;
                    }
                    else
                    {
                        Cierres.Add(
                            new TRegCierres() { MsgError = _CBCierres.MsgError }
                            );
                    }
                }
                else
                {
                    Cierres.Add(
                        new TRegCierres() { MsgError = "Conexión inválida" }
                        );
                }
                _Transaccion.Conexion.Close();
                return Cierres;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                Cierres.Add(
                     new TRegCierres() { MsgError = ex.Message }
                     );
                Metodos.Save_Msg(this, ex.Message, "Cierres_Listar ");
                return Cierres;

            }
        }
        /// <summary>
        /// Inserts a closing inside a transaction. The returned string is overloaded: on success it
        /// is the saved record's tipo, otherwise it is the data layer's MsgError, "Conexión
        /// inválida", or an exception message. Callers must know which values count as success.
        /// </summary>
        public string Cierres_Guardar
                            (string pConexion, TRegCierres pCierres)
        {
            try
            {
                // The transaction is opened before the connection is validated. That is why the
                // invalid-connection branch below must also call RollBack.
                _Transaccion.BeginTransaction();
                string msg = "";
                if (ValidarConexion(pConexion))
                {
                    _CBCierres = new TCBCierres(_Transaccion.Conexion);
                    _CBCierres.Cols = pCierres;
                    if (!_CBCierres.Guardar())
                    {
                        _Transaccion.RollBack();
                        // The assignment-in-return stores the error in msg and returns it in one
                        // step. The rollback just above undoes any partial insert.
                        return msg = _CBCierres.MsgError;
                    }
                    // The tipo is read back from Cols after Guardar, so it reflects whatever value
                    // the insert left in the record.
                    msg = _CBCierres.Cols.tipo;
                }
                else
                {
                    _Transaccion.RollBack();
                    return msg = "Conexión inválida";

                }
                // Commit must run before the connection is closed. Closing first would discard the
                // pending insert.
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return msg;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                Metodos.Save_Msg(this, ex.Message, "Cierres_Guardar ");
                // After rolling back and logging, the raw exception text becomes the return value.
                // It is indistinguishable in type from a success value.
                return ex.Message;

            }
        }
        /// <summary>
        /// Updates a closing identified by the fields already in pCierres. On success it returns an
        /// empty string; any non-empty result is an error text from the data layer, the connection
        /// check, or an exception.
        /// </summary>
        public string Cierres_Modificar
                            (string pConexion,TRegCierres  pCierres)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string msg = "";
                if (ValidarConexion(pConexion))
                {
                    _CBCierres = new TCBCierres(_Transaccion.Conexion);
                    _CBCierres.Cols = pCierres;
                    if (!_CBCierres.Modificar())
                    {
                        _Transaccion.RollBack();
                        return msg = _CBCierres.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return msg = "Conexión inválida";

                }
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return msg;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                Metodos.Save_Msg(this, ex.Message, "Cierres_Modificar ");
                return ex.Message;

            }
        }
        /// <summary>
        /// Deletes the closing with the given company, date and type inside a transaction. It
        /// returns an empty string on success and the error text otherwise.
        /// </summary>
        public string Cierres_Eliminar(string pConexion, int pempresa,
                          DateTime pfecha, string ptipo)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string msg = "";
                if (ValidarConexion(pConexion))
                {
                    _CBCierres = new TCBCierres(_Transaccion.Conexion);
                    // Only the key columns are set on a fresh Cols before Eliminar, so the delete
                    // is driven by this key alone.
                    _CBCierres.Cols.empresa = pempresa;
                    _CBCierres.Cols.fecha = pfecha;
                    _CBCierres.Cols.tipo = ptipo;
                    if (!_CBCierres.Eliminar())
                    {
                        _Transaccion.RollBack();
                        return msg = _CBCierres.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return msg = "Conexión inválida";

                }
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return msg;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                Metodos.Save_Msg(this, ex.Message, "Cierres_Eliminar ");
                return ex.Message;

            }
        }
        #endregion
        #region "Cuentas Bancarias"
        /// <summary>
        /// Reads one bank account by company and ID. It follows the same rules as Cierres_Consulta:
        /// a loaded record, an empty record when not found, or a record with MsgError on an invalid
        /// connection or an exception.
        /// </summary>
        public TRegCBCuentas Cuentas_Consulta(string pConexion, int pEmpresa, int pID)
        {
            TRegCBCuentas Cuentas = new TRegCBCuentas();

            try
            {

                _CBCuentas = new TCBCuentas(_Transaccion.Conexion);
                if (ValidarConexion(pConexion))
                {
                    _CBCuentas = new TCBCuentas(_Transaccion.Conexion);
                    _CBCuentas.Cols.Empresa = pEmpresa;
                    _CBCuentas.Cols.ID = pID;
                    if (_CBCuentas.ListKey())
                    {
                        Cuentas = _CBCuentas.Cols;
                    }
                }
                else
                {
                    Cuentas = new TRegCBCuentas() { MsgError = "Conexión inválida" };
                }
                _Transaccion.Conexion.Close();
                return Cuentas;
            }
            catch (Exception ex)
            {
                Cuentas = new TRegCBCuentas() { MsgError = ex.Message };
                Metodos.Save_Msg(this, ex.Message, "Cuentas_Consulta ");
                return Cuentas;
            }
        }
        /// <summary>
        /// Lists the accounts of one company in one currency through ListKeyMon.
        /// </summary>
        public List<TRegCBCuentas> Cuentas_ConsultaMon(string pConexion, int pEmpresa, int pMoneda)
        {
            List<TRegCBCuentas> Cuentas = new List<TRegCBCuentas>();
            try
            {

                _CBCuentas = new TCBCuentas(_Transaccion.Conexion);
                if (ValidarConexion(pConexion))
                {
                    _CBCuentas = new TCBCuentas(_Transaccion.Conexion);
                    _CBCuentas.Cols.Empresa = pEmpresa;
                    _CBCuentas.Cols.Moneda = pMoneda;
                    // When ListKeyMon returns false, the list stays empty and no error record is
                    // added, unlike Cuentas_Listar. An empty result can therefore mean either "no
                    // accounts" or a data-layer failure.
                    if (_CBCuentas.ListKeyMon())
                    {
                        Cuentas = _CBCuentas.ColsList;
                    }
                }
                else
                {
                    Cuentas.Add(
                        new TRegCBCuentas() { MsgError = "Conexión inválida" }
                        );
                }
                _Transaccion.Conexion.Close();
                return Cuentas;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                Cuentas.Add(
                            new TRegCBCuentas() { MsgError = ex.Message }
                            );
                // Exceptions here are logged under the "Cuentas_Listar " label, the same one
                // Cuentas_Listar uses.
                Metodos.Save_Msg(this, ex.Message, "Cuentas_Listar ");
                return Cuentas;

            }
        }
        /// <summary>
        /// Lists bank accounts that match the filter. On any failure it returns a one-element list
        /// whose element carries MsgError, which callers must check before using the rows.
        /// </summary>
        public List<TRegCBCuentas> Cuentas_Listar(string pConexion, ParamFilter pParam)
        {
            List<TRegCBCuentas> Cuentas = new List<TRegCBCuentas>();
            try
            {
                if (ValidarConexion(pConexion))
                {

                    _CBCuentas = new TCBCuentas(_Transaccion.Conexion);
                    if (_CBCuentas.Listar(pParam))
                    {
                        Cuentas = _CBCuentas.ColsList;
                    }
                    else
                    {
                        Cuentas.Add(
                            new TRegCBCuentas() { MsgError = _CBCuentas.MsgError }
                            );
                    }
                }
                else
                {
                    Cuentas.Add(
                        new TRegCBCuentas() { MsgError = "Conexión inválida" }
                        );
                }
                _Transaccion.Conexion.Close();
                return Cuentas;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                Cuentas.Add(
                            new TRegCBCuentas() { MsgError = ex.Message }
                            );
                Metodos.Save_Msg(this, ex.Message, "Cuentas_Listar ");
                return Cuentas;

            }
        }
        /// <summary>
        /// Inserts a bank account and, on success, returns its ID as text. For example, an account
        /// saved with ID 15 returns "15". Any other outcome returns an error message in the same
        /// string.
        /// </summary>
        public string Cuentas_Guardar(string pConexion, TRegCBCuentas pCuentas)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string msg = "";
                if (ValidarConexion(pConexion))
                {
                    _CBCuentas = new TCBCuentas(_Transaccion.Conexion);
                    _CBCuentas.Cols = pCuentas;
                    if (!_CBCuentas.Guardar())
                    {
                        _Transaccion.RollBack();
                        return msg = _CBCuentas.MsgError;
                    }
                    // The ID is read after Guardar, so it is the value the insert leaves in Cols,
                    // not necessarily the one the caller passed in.
                    msg = _CBCuentas.Cols.ID.ToString();
                }
                else
                {
                    _Transaccion.RollBack();
                    return msg = "Conexión inválida";

                }
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return msg;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                Metodos.Save_Msg(this, ex.Message, "Cuentas_Guardar ");
                return ex.Message;

            }
        }
        /// <summary>
        /// Updates a bank account from pCuentas inside a transaction. It returns an empty string on
        /// success, or the error text, with the transaction rolled back.
        /// </summary>
        public string Cuentas_Modificar(string pConexion, TRegCBCuentas pCuentas)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string msg = "";
                if (ValidarConexion(pConexion))
                {
                    _CBCuentas = new TCBCuentas(_Transaccion.Conexion);
                    _CBCuentas.Cols = pCuentas;
                    if (!_CBCuentas.Modificar())
                    {
                        _Transaccion.RollBack();
                        return msg = _CBCuentas.MsgError;
                    }

                }
                else
                {
                    _Transaccion.RollBack();
                    return msg = "Conexión inválida";

                }
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return msg;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                Metodos.Save_Msg(this, ex.Message, "Cuentas_Modificar ");
                return ex.Message;

            }
        }
        /// <summary>
        /// Deletes the account with the given company and ID. An empty result means the delete was
        /// committed.
        /// </summary>
        public string Cuentas_Eliminar(string pConexion, int pEmpresa, int pID)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string msg = "";
                if (ValidarConexion(pConexion))
                {
                    _CBCuentas = new TCBCuentas(_Transaccion.Conexion);
                    _CBCuentas.Cols.Empresa = pEmpresa;
                    _CBCuentas.Cols.ID = pID;
                    if (!_CBCuentas.Eliminar())
                    {
                        _Transaccion.RollBack();
                        return msg = _CBCuentas.MsgError;
                    }

                }
                else
                {
                    _Transaccion.RollBack();
                    return msg = "Conexión inválida";

                }
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return msg;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                Metodos.Save_Msg(this, ex.Message, "Cuentas_Eliminar ");
                return ex.Message;

            }
        }
        #endregion


        #region "Interfaz Auxiliar"
        /// <summary>
        /// Inserts one bank interface header and returns its ID as text on success. Exceptions are
        /// logged under the "Cuentas_Guardar " label.
        /// </summary>
        public string InterfazAux_Guardar(string pConexion, TRegCBInterfazAuxiliares pInterfazAux)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string msg = "";
                if (ValidarConexion(pConexion))
                {
                    _CBInterfazAux = new TCBInterfazAuxiliares(_Transaccion.Conexion);
                    _CBInterfazAux.Cols = pInterfazAux;
                    if (!_CBInterfazAux.Guardar())
                    {
                        _Transaccion.RollBack();
                        return msg = _CBInterfazAux.MsgError;
                    }
                    msg = _CBInterfazAux.Cols.ID.ToString();
                }
                else
                {
                    _Transaccion.RollBack();
                    return msg = "Conexión inválida";

                }
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return msg;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                Metodos.Save_Msg(this, ex.Message, "Cuentas_Guardar ");
                return ex.Message;

            }
        }
        /// <summary>
        /// Updates an interface header from pInterfazAux. It returns an empty string on success.
        /// Exceptions are logged under the "Cuentas_Modificar " label.
        /// </summary>
        public string InterfazAux_Modificar(string pConexion, TRegCBInterfazAuxiliares pInterfazAux)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string msg = "";
                if (ValidarConexion(pConexion))
                {
                    _CBInterfazAux = new TCBInterfazAuxiliares(_Transaccion.Conexion);
                    _CBInterfazAux.Cols = pInterfazAux;
                    if (!_CBInterfazAux.Modificar())
                    {
                        _Transaccion.RollBack();
                        return msg = _CBInterfazAux.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return msg = "Conexión inválida";

                }
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return msg;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                Metodos.Save_Msg(this, ex.Message, "Cuentas_Modificar ");
                return ex.Message;

            }
        }
        /// <summary>
        /// Sends a batch of payroll checks to the bank interface in one transaction. For each check
        /// it writes an unfinished header, copies its payroll detail lines, flags the header as
        /// finished, and stamps the source check with a closing date. A single audit row for the
        /// payroll type is written at the end. Any failed step rolls back the whole batch,
        /// including checks already processed, and returns that step's error.
        /// </summary>
        public string InterfazAux_EnvioSolCheques(string pConexion, List<TRegPLChequesGen> pChequeGen, int pModulo, String pUsuario)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string msg = "";
                if (ValidarConexion(pConexion))
                {
                    ParamFilter _Param = new ParamFilter();

                    // The detail writer, detail reader, source-check writer and payroll-type
                    // reader are created once and reused for every check. The header object is
                    // recreated per check inside the loop.
                    _CBDeTInterfazAux = new TCBDetalleInterfazAuxiliares(_Transaccion.Conexion);
                    _DetCheque = new WELVAVEX.Planillas.TPLChequesGenDetalle(_Transaccion.Conexion);
                    _ChequeGen = new WELVAVEX.Planillas.TPLChequesGen(_Transaccion.Conexion);
                    _Auditoria = new WELVAVEX.Planillas.TAuditoria(_Transaccion.Conexion);
                    _TipoPlanilla = new WELVAVEX.Planillas.TTipoPlanilla(_Transaccion.Conexion);
                    // These are overwritten on every pass, so after the loop they hold the last
                    // check's values. With an empty list they stay 0, and the payroll-type lookup
                    // and audit row still run with company 0 and type 0.
                    int TipoPlanilla = 0;
                    int Empresa = 0;

                    foreach (TRegPLChequesGen item in pChequeGen)
                    {
                        _CBInterfazAux = new TCBInterfazAuxiliares(_Transaccion.Conexion);
                        _CBInterfazAux.Cols.Empresa = item.Empresa;
                        _CBInterfazAux.Cols.Cuenta = item.CtaBancaria;
                        _CBInterfazAux.Cols.Fecha = item.Fecha;
                        _CBInterfazAux.Cols.Beneficiario = item.PagarA;
                        _CBInterfazAux.Cols.Monto = Convert.ToDouble(item.Monto);
                        // The concept is cut to its first 255 characters. For example, a
                        // 300-character concept keeps characters 0 to 254. A null Concepto throws
                        // here, which lands in the catch and rolls back the batch.
                        _CBInterfazAux.Cols.Concepto = item.Concepto.Length > 255 ? item.Concepto.Substring(0, 255) : item.Concepto;
                        // The header is stored as unfinished until all its detail lines are
                        // written. It is switched to finished further down in the same
                        // transaction.
                        _CBInterfazAux.Cols.Terminado = false;
                        _CBInterfazAux.Cols.Modulo = pModulo;
                        _CBInterfazAux.Cols.IDDocum = -1;
                        _CBInterfazAux.Cols.Cambio = 1;
                        TipoPlanilla = item.TipoPlanilla;
                        Empresa = item.Empresa;
                        // The header ID is read after Guardar and used as the parent key of every
                        // detail line. The header must therefore be saved before the detail loop.
                        if (!_CBInterfazAux.Guardar())
                        {
                            _Transaccion.RollBack();
                            return msg = _CBInterfazAux.MsgError;
                        }

                        List<TRegPLChequesGenDetalle> ChequeDetalle = new List<TRegPLChequesGenDetalle>();
                        // The detail lines for this check are selected by company, employee,
                        // payroll type, payroll number and check type. The filter object is
                        // reused, and every field it needs is reassigned each pass.
                        _Param.Empresa = item.Empresa;
                        _Param.Empleado = item.Empleado;
                        _Param.TipoPlanilla = item.TipoPlanilla;
                        _Param.NumNomina = item.NumNomina;
                        _Param.TipoDoc = item.TipoCheque;
                        if (!_DetCheque.Listar(_Param))
                        {
                            _Transaccion.RollBack();
                            return msg = _DetCheque.MsgError;
                        }
                        // The list built on the line above is replaced by the reader's result, so
                        // only the ColsList from this Listar call is walked.
                        ChequeDetalle = _DetCheque.ColsList;
                        foreach (TRegPLChequesGenDetalle itemD in ChequeDetalle)
                        {
                            _CBDeTInterfazAux.Cols.Empresa = itemD.Empresa;
                            // Each copied line points at the header just saved through its Cheque
                            // field, and keeps its original line number from the payroll detail.
                            _CBDeTInterfazAux.Cols.Cheque = _CBInterfazAux.Cols.ID;
                            _CBDeTInterfazAux.Cols.Num_Linea = itemD.Linea;
                            _CBDeTInterfazAux.Cols.Cuenta_Contable = itemD.CtaContable;
                            _CBDeTInterfazAux.Cols.Credito = itemD.Credito;
                            _CBDeTInterfazAux.Cols.Monto = Convert.ToDouble(itemD.Monto);
                            // Descriptions are cut to 50 characters, so a 65-character description
                            // keeps characters 0 to 49.
                            _CBDeTInterfazAux.Cols.Descripcion = itemD.Descripcion.Length > 50 ? itemD.Descripcion.Substring(0, 50) : itemD.Descripcion;
                            _CBDeTInterfazAux.Cols.Centro_Costo = itemD.Centro_Costo;
                            if (!_CBDeTInterfazAux.Guardar())
                            {
                                _Transaccion.RollBack();
                                return msg = _CBDeTInterfazAux.MsgError;
                            }
                        }
                        // Only after every detail line is saved is the header flagged as finished
                        // and updated.
                        _CBInterfazAux.Cols.Terminado = true;
                        if (!_CBInterfazAux.Modificar())
                        {
                            _Transaccion.RollBack();
                            return msg = _CBInterfazAux.MsgError;
                        }

                        // The caller's check record itself becomes Cols, so setting FechaCierre
                        // also changes the object in pChequeGen. The update then marks the source
                        // check closed at the current local time.
                        _ChequeGen.Cols = item;
                        _ChequeGen.Cols.FechaCierre = DateTime.Now;
                        if (!_ChequeGen.Modificar())
                        {
                            _Transaccion.RollBack();
                            return msg = _ChequeGen.MsgError;
                        }
                    }
                    _TipoPlanilla.Cols.Empresa = Empresa;
                    _TipoPlanilla.Cols.TipoPlanilla = TipoPlanilla;
                    // ListKey's result is not tested. The audit comment is built from whatever
                    // Descripcion and NumNomina the payroll-type Cols holds afterwards.
                    _TipoPlanilla.ListKey();

                    // A fresh audit object replaces the one created before the loop. Its movement
                    // code "SOLCHEQUES" tags this as a check-request batch.
                    _Auditoria = new WELVAVEX.Planillas.TAuditoria(_Transaccion.Conexion);
                    _Auditoria.Cols.Empresa = Empresa;
                    _Auditoria.Cols.Movimiento = "SOLCHEQUES";
                    _Auditoria.Cols.Usuario = pUsuario;
                    _Auditoria.Cols.Comentario = _TipoPlanilla.Cols.Descripcion + ": " + _TipoPlanilla.Cols.NumNomina.ToString();
                    if (!_Auditoria.Guardar())
                    {
                        _Transaccion.RollBack();
                        return msg = _Auditoria.MsgError;
                    }

                }
                else
                {
                    _Transaccion.RollBack();
                    return msg = "Conexión inválida";

                }
                // Commit happens only after every check and the audit row succeed, so the batch is
                // all-or-nothing.
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return msg;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                Metodos.Save_Msg(this, ex.Message, "InterfazAux_EnvioSol ");
                return ex.Message;
            }
        }
        /// <summary>
        /// Same per-item flow as InterfazAux_EnvioSolCheques, but for payroll notes. One note
        /// header and its copied detail lines are written per note, each header is flagged finished
        /// after its lines, and each source note is stamped closed. One "SOLCHEQUESN" audit row is
        /// written at the end. All of it runs in one transaction.
        /// </summary>
        public string InterfazAux_EnvioSolNotas(string pConexion, List<TRegPLNotasGen> pNotasGen, int pModulo, String pUsuario)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string msg = "";
                if (ValidarConexion(pConexion))
                {
                    ParamFilter _Param = new ParamFilter();

                    _CBDetNotasAux = new TCBInterfazNotasDetalle(_Transaccion.Conexion);
                    _DetNotas = new WELVAVEX.Planillas.TPLNotasGenDetalle(_Transaccion.Conexion);
                    _NotasGen = new WELVAVEX.Planillas.TPLNotasGen(_Transaccion.Conexion);
                    _Auditoria = new WELVAVEX.Planillas.TAuditoria(_Transaccion.Conexion);
                    _TipoPlanilla = new WELVAVEX.Planillas.TTipoPlanilla(_Transaccion.Conexion);
                    int TipoPlanilla = 0;
                    int Empresa = 0;

                    foreach (TRegPLNotasGen item in pNotasGen)
                    {
                        // A new note header is built per note, so each note gets its own header
                        // ID. Tipo is always "D" here.
                        _CBNotasAux = new TCBInterfazNotas(_Transaccion.Conexion);
                        _CBNotasAux.Cols.Empresa = item.Empresa;
                        _CBNotasAux.Cols.Tipo = "D";
                        _CBNotasAux.Cols.Cuenta = item.CtaBancaria;
                        _CBNotasAux.Cols.Fecha = item.Fecha;
                        _CBNotasAux.Cols.Monto = item.Monto;
                        _CBNotasAux.Cols.Concepto = item.Concepto.Length > 255 ? item.Concepto.Substring(0, 255) : item.Concepto;
                        _CBNotasAux.Cols.Terminado = false;
                        _CBNotasAux.Cols.Modulo = pModulo;
                        // IDDocum is given as the string "-1" here, while the check header takes
                        // the integer -1.
                        _CBNotasAux.Cols.IDDocum = "-1";
                        TipoPlanilla = item.TipoPlanilla;
                        Empresa = item.Empresa;
                        if (!_CBNotasAux.Guardar())
                        {
                            _Transaccion.RollBack();
                            return msg = _CBNotasAux.MsgError;
                        }

                        List<TRegPLNotasGenDetalle> NotasDetalle = new List<TRegPLNotasGenDetalle>();
                        _Param.Empresa = item.Empresa;
                        _Param.Empleado = item.Empleado;
                        _Param.TipoPlanilla = item.TipoPlanilla;
                        _Param.NumNomina = item.NumNomina;
                        _Param.TipoDoc = item.TipoNota;
                        if (!_DetNotas.Listar(_Param))
                        {
                            _Transaccion.RollBack();
                            return msg = _DetNotas.MsgError;
                        }
                        NotasDetalle = _DetNotas.ColsList;
                        foreach (TRegPLNotasGenDetalle itemD in NotasDetalle)
                        {
                            _CBDetNotasAux.Cols.Empresa = itemD.Empresa;
                            // Every detail line references the note header ID assigned by the
                            // Guardar call above. The detail lines keep their original payroll
                            // line numbers.
                            _CBDetNotasAux.Cols.Nota = _CBNotasAux.Cols.ID;
                            _CBDetNotasAux.Cols.Linea = itemD.Linea; ;
                            _CBDetNotasAux.Cols.CtaContable = itemD.CtaContable;
                            _CBDetNotasAux.Cols.Credito = itemD.Credito;
                            _CBDetNotasAux.Cols.Monto = Convert.ToDouble(itemD.Monto);
                            _CBDetNotasAux.Cols.Descripcion = itemD.Descripcion.Length > 50 ? itemD.Descripcion.Substring(0, 50) : itemD.Descripcion;
                            _CBDetNotasAux.Cols.Centro_Costo = itemD.Centro_Costo;
                            if (!_CBDetNotasAux.Guardar())
                            {
                                _Transaccion.RollBack();
                                return msg = _CBDetNotasAux.MsgError;
                            }
                        }
                        // The header is flagged finished only after all its lines are saved. A
                        // failure before this point rolls back the unfinished header together with
                        // everything else.
                        _CBNotasAux.Cols.Terminado = true;
                        if (!_CBNotasAux.Modificar())
                        {
                            _Transaccion.RollBack();
                            return msg = _CBNotasAux.MsgError;
                        }

                        // The caller's note object is reused as Cols, so its FechaCierre is
                        // overwritten with the current time before the update.
                        _NotasGen.Cols = item;
                        _NotasGen.Cols.FechaCierre = DateTime.Now;
                        if (!_NotasGen.Modificar())
                        {
                            _Transaccion.RollBack();
                            return msg = _NotasGen.MsgError;
                        }
                    }
                    // The lookup uses the company and payroll type of the last note processed. Its
                    // result is not tested before the audit comment is built from it.
                    _TipoPlanilla.Cols.Empresa = Empresa;
                    _TipoPlanilla.Cols.TipoPlanilla = TipoPlanilla;
                    _TipoPlanilla.ListKey();

                    _Auditoria = new WELVAVEX.Planillas.TAuditoria(_Transaccion.Conexion);
                    _Auditoria.Cols.Empresa = Empresa;
                    _Auditoria.Cols.Movimiento = "SOLCHEQUESN";
                    _Auditoria.Cols.Usuario = pUsuario;
                    _Auditoria.Cols.Comentario = _TipoPlanilla.Cols.Descripcion + ": " + _TipoPlanilla.Cols.NumNomina.ToString();
                    if (!_Auditoria.Guardar())
                    {
                        _Transaccion.RollBack();
                        return msg = _Auditoria.MsgError;
                    }

                }
                else
                {
                    _Transaccion.RollBack();
                    return msg = "Conexión inválida";

                }
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return msg;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                Metodos.Save_Msg(this, ex.Message, "InterfazAux_EnvioSol ");
                return ex.Message;
            }
        }
        /// <summary>
        /// Sends many payroll notes to the bank interface as a single consolidated note in one
        /// transaction. All detail lines of all notes are gathered and their amounts summed, and
        /// each source note is stamped closed. Then one header with the total and pConcepto is
        /// saved, the gathered lines are renumbered under it, and one audit row is written.
        /// </summary>
        public string InterfazAux_EnvioSolNotasConsolidado(string pConexion, List<TRegPLNotasGen> pNotasGen, string pConcepto, int pModulo, String pUsuario)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string msg = "";
                if (ValidarConexion(pConexion))
                {
                    ParamFilter _Param = new ParamFilter();

                    // Unlike the per-note method, this header object is created once, because only
                    // one header is saved.
                    _CBNotasAux = new TCBInterfazNotas(_Transaccion.Conexion);
                    _CBDetNotasAux = new TCBInterfazNotasDetalle(_Transaccion.Conexion);
                    _DetNotas = new WELVAVEX.Planillas.TPLNotasGenDetalle(_Transaccion.Conexion);
                    _NotasGen = new WELVAVEX.Planillas.TPLNotasGen(_Transaccion.Conexion);
                    _Auditoria = new WELVAVEX.Planillas.TAuditoria(_Transaccion.Conexion);
                    _TipoPlanilla = new WELVAVEX.Planillas.TTipoPlanilla(_Transaccion.Conexion);
                    // The accumulators start empty or at zero. After the loop, Empresa,
                    // TipoPlanilla and Cuenta hold the last note's values, and Monto holds the
                    // grand total.
                    List<TRegPLNotasGenDetalle> RegNotasDetalle = new List<TRegPLNotasGenDetalle>();
                    decimal Monto = 0;
                    int TipoPlanilla = 0;
                    int Empresa = 0;
                    int Cuenta = 0;
                    int LineaDet = 0;
                    foreach (TRegPLNotasGen item in pNotasGen)
                    {
                        TipoPlanilla = item.TipoPlanilla;
                        Empresa = item.Empresa;
                        Cuenta = item.CtaBancaria;

                        List<TRegPLNotasGenDetalle> NotasDetalle = new List<TRegPLNotasGenDetalle>();
                        _Param.Empresa = item.Empresa;
                        _Param.Empleado = item.Empleado;
                        _Param.TipoPlanilla = item.TipoPlanilla;
                        _Param.NumNomina = item.NumNomina;
                        _Param.TipoDoc = item.TipoNota;
                        if (!_DetNotas.Listar(_Param))
                        {
                            _Transaccion.RollBack();
                            return msg = _DetNotas.MsgError;
                        }
                        NotasDetalle = _DetNotas.ColsList;
                        foreach (TRegPLNotasGenDetalle itemD in NotasDetalle)
                        {
                            // Lines are gathered in the order the notes are given, and each note's
                            // lines in the order Listar returns them.
                            RegNotasDetalle.Add(itemD);
                            // The total is kept in decimal. For example, lines of 100.50, 200.00
                            // and 49.50 give a header Monto of 350.00.
                            Monto = Monto + itemD.Monto;
                        }

                        // Source notes are marked closed before the consolidated header exists.
                        // This is only valid because a later failure rolls all of these updates
                        // back.
                        _NotasGen.Cols = item;
                        _NotasGen.Cols.FechaCierre = DateTime.Now;
                        if (!_NotasGen.Modificar())
                        {
                            _Transaccion.RollBack();
                            return msg = _NotasGen.MsgError;
                        }
                    }
                    _TipoPlanilla.Cols.Empresa = Empresa;
                    _TipoPlanilla.Cols.TipoPlanilla = TipoPlanilla;
                    _TipoPlanilla.ListKey();
                    _CBNotasAux.Cols.Empresa = Empresa;
                    _CBNotasAux.Cols.Tipo = "D";
                    _CBNotasAux.Cols.Cuenta = Cuenta;
                    // The header date is the payroll type's FechaHasta, not a date from any single
                    // note. This is why the payroll-type lookup must come before the header is
                    // filled.
                    _CBNotasAux.Cols.Fecha = _TipoPlanilla.Cols.FechaHasta;
                    _CBNotasAux.Cols.Monto = Monto;
                    // The caller's concept is cut to 255 characters. A null pConcepto throws and
                    // rolls everything back.
                    _CBNotasAux.Cols.Concepto = pConcepto.Length > 255 ? pConcepto.Substring(0, 255) : pConcepto;
                    _CBNotasAux.Cols.Terminado = false;
                    _CBNotasAux.Cols.Modulo = pModulo;
                    _CBNotasAux.Cols.IDDocum = "-1";
                    if (!_CBNotasAux.Guardar())
                    {
                        _Transaccion.RollBack();
                        return msg = _CBNotasAux.MsgError;
                    }

                    foreach (TRegPLNotasGenDetalle itemD in RegNotasDetalle)
                    {
                        LineaDet = LineaDet + 1;
                        _CBDetNotasAux.Cols.Empresa = itemD.Empresa;
                        // All gathered lines hang off the single header ID returned by the Guardar
                        // above.
                        _CBDetNotasAux.Cols.Nota = _CBNotasAux.Cols.ID;
                        _CBDetNotasAux.Cols.Linea = LineaDet; ;
                        _CBDetNotasAux.Cols.CtaContable = itemD.CtaContable;
                        _CBDetNotasAux.Cols.Credito = itemD.Credito;
                        _CBDetNotasAux.Cols.Monto = Convert.ToDouble(itemD.Monto);
                        _CBDetNotasAux.Cols.Descripcion = itemD.Descripcion.Length > 50 ? itemD.Descripcion.Substring(0, 50) : itemD.Descripcion;
                        _CBDetNotasAux.Cols.Centro_Costo = itemD.Centro_Costo;
                        if (!_CBDetNotasAux.Guardar())
                        {
                            _Transaccion.RollBack();
                            return msg = _CBDetNotasAux.MsgError;
                        }
                    }
                    // The consolidated header is flagged finished only after every gathered line
                    // is saved.
                    _CBNotasAux.Cols.Terminado = true;
                    if (!_CBNotasAux.Modificar())
                    {
                        _Transaccion.RollBack();
                        return msg = _CBNotasAux.MsgError;
                    }
                    // The audit row carries the same movement code, "SOLCHEQUESN", as the per-note
                    // method, with a comment built from the payroll type's description and number.
                    _Auditoria = new WELVAVEX.Planillas.TAuditoria(_Transaccion.Conexion);
                    _Auditoria.Cols.Empresa = Empresa;
                    _Auditoria.Cols.Movimiento = "SOLCHEQUESN";
                    _Auditoria.Cols.Usuario = pUsuario;
                    _Auditoria.Cols.Comentario = _TipoPlanilla.Cols.Descripcion + ": " + _TipoPlanilla.Cols.NumNomina.ToString();
                    if (!_Auditoria.Guardar())
                    {
                        _Transaccion.RollBack();
                        return msg = _Auditoria.MsgError;
                    }

                }
                else
                {
                    _Transaccion.RollBack();
                    return msg = "Conexión inválida";

                }
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return msg;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                Metodos.Save_Msg(this, ex.Message, "InterfazAux_EnvioSol ");
                return ex.Message;
            }
        }
        /// <summary>
        /// Inserts one bank deposit through InsertarDeposito in a transaction. It returns "ID:"
        /// followed by the new ID on success, for example "ID:42", and an error text otherwise, so
        /// the "ID:" prefix marks success.
        /// </summary>
        public string Deposito_Ingresar(string pConexion, TRegCBDeposito pDeposito)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string msg = "";
                if (ValidarConexion(pConexion))
                {
                    ParamFilter _Param = new ParamFilter();
                    _CBDeposito = new TCBDepositos(_Transaccion.Conexion);
                    _CBDeposito.Cols = pDeposito;

                    if (!_CBDeposito.InsertarDeposito())
                    {
                        _Transaccion.RollBack();
                        return msg = _CBDeposito.MsgError;
                    }
                    // The ID is read after the insert, so it is the value InsertarDeposito leaves
                    // in Cols.
                    msg = string.Format("ID:{0}", _CBDeposito.Cols.ID);
                }
                else
                {
                    _Transaccion.RollBack();
                    return msg = "Conexión inválida";

                }
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return msg;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                // Exceptions roll back the deposit and are logged under the "Deposito_Ingresar"
                // label before their message is returned.
                Metodos.Save_Msg(this, ex.Message, "Deposito_Ingresar");
                return ex.Message;
            }
        }
        #endregion
    }
}
