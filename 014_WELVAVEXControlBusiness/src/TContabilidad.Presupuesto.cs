/*
 * Provides create, read, list, update and delete operations for six kinds of records: module
 * reconciliation, parameters, budget, budget history, SAP dimensions and account subtypes. Each
 * operation drives a table-access object bound to the connection held in the shared _Transaccion.
 * Writing methods begin a transaction, check the connection name with ValidarConexion, load the
 * table object's Cols and call Guardar, Modificar or Eliminar. They then either roll back and
 * return the object's MsgError, or commit, close the connection and return a success string.
 * Reading methods begin no transaction; they fill key columns or pass a ParamFilter and return the
 * loaded record or list, carrying failures inside MsgError instead of throwing. Every method
 * catches exceptions, logs them through Save_Msg with a method tag, and reuses the same
 * _Transaccion and per-entity fields, so concurrent calls on one instance would share that state.
 */
using WELVAVEX.AccesoTablas;
using WELVAVEX.Generales;
using System;
using System.Collections.Generic;
using WELVAVEX.Contabilidad;

namespace WELVAVEX.ControlBusiness
{
    public partial class TContabilidad : TControlBusiness
    {

        #region ModulosConcilia

        /// <summary>
        /// Updates one module reconciliation row from the caller's record. It returns an empty
        /// string on success and otherwise the table object's MsgError, "Conexión inválida" or the
        /// exception message. Callers therefore test for an empty result rather than a flag.
        /// </summary>
        public string ModulosConcilia_Modificar(string pConexion, TRegModulosConcilia pModulosConcilia)
        {
            try
            {
                // The transaction is opened before the connection check, which is why the
                // invalid-connection branch below also has to call RollBack before it returns.
                _Transaccion.BeginTransaction();

                string msgError = "";

                if (ValidarConexion(pConexion))
                {
                    // A new table object is built on each call and bound to the transaction's
                    // connection as it stands now. It is stored in the shared _ModulosConcilia
                    // field, replacing whatever an earlier call left there.
                    _ModulosConcilia = new WELVAVEX.Contabilidad.TModulosConcilia(_Transaccion.Conexion);
                    _ModulosConcilia.Cols = pModulosConcilia;
                    // A false result means the update did not go through. The transaction is
                    // discarded and the table object's own message becomes the return value, so
                    // nothing from this call is committed.
                    if (!_ModulosConcilia.Modificar())
                    {
                        _Transaccion.RollBack();
                        return msgError = _ModulosConcilia.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    // The error text is assigned and returned in one expression; the caller sees
                    // it in the same string slot a table error would use.
                    return msgError = "Conexión inválida";
                }

                // Commit has to come before Close so the change is made permanent while the
                // connection is still open.
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();

                return msgError;
            }
            catch (Exception E)
            {
                // Discards whatever ran before the exception, then logs the message under this
                // method's tag. The caller receives the raw exception text in place of the empty
                // success string.
                _Transaccion.RollBack();

                WELVAVEX.Mensajes.Metodos.Save_Msg(this, E.Message, "ModulosConcilia_Modificar ");
                return E.Message;
            }
        }

        /// <summary>
        /// Deletes the module reconciliation row identified by name and constant. It returns "" on
        /// success, otherwise an error text built the same way as in ModulosConcilia_Modificar.
        /// </summary>
        public string ModulosConcilia_Eliminar(string pConexion, string pNombre, int pConstante)
        {
            try
            {
                _Transaccion.BeginTransaction();

                string msgError = "";

                if (ValidarConexion(pConexion))
                {
                    _ModulosConcilia = new WELVAVEX.Contabilidad.TModulosConcilia(_Transaccion.Conexion);
                    // The key is written into the default Cols of the fresh object rather than
                    // into a caller record, so Eliminar sees only Modulo_Nombre and
                    // Modulo_Constante as supplied here.
                    _ModulosConcilia.Cols.Modulo_Nombre = pNombre;
                    _ModulosConcilia.Cols.Modulo_Constante = pConstante;
                    if (!_ModulosConcilia.Eliminar())
                    {
                        _Transaccion.RollBack();
                        return msgError = _ModulosConcilia.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return msgError = "Conexión inválida";
                }

                _Transaccion.Commit();
                _Transaccion.Conexion.Close();

                return msgError;
            }
            catch (Exception E)
            {
                // The rollback undoes any part of the delete that ran before the exception; the
                // message is then logged and returned.
                _Transaccion.RollBack();

                WELVAVEX.Mensajes.Metodos.Save_Msg(this, E.Message, "ModulosConcilia_Eliminar ");
                return E.Message;
            }
        }
        #endregion

        #region Parametros

        /// <summary>
        /// Reads one parameters row by company and entry type. It has three outcomes: the loaded
        /// Cols when ListKey finds the row, and a fresh TRegParametros with no MsgError when it
        /// does not, so a blank record means not found. The third is a record holding only
        /// MsgError, for an invalid connection or an exception.
        /// </summary>
        public TRegParametros Parametros_Consulta(string pConexion, int pEmpresa, int pTipoAsiento)
        {
            TRegParametros r = new TRegParametros();
            try
            {
                // This object is replaced below when the connection is valid. The second
                // construction reads _Transaccion.Conexion after ValidarConexion has run.
                _Parametros = new WELVAVEX.Contabilidad.TParametros(_Transaccion.Conexion);

                if (ValidarConexion(pConexion))
                {
                    _Parametros = new WELVAVEX.Contabilidad.TParametros(_Transaccion.Conexion);
                    _Parametros.Cols.Empresa = pEmpresa;
                    _Parametros.Cols.TipoAsiento = pTipoAsiento;

                    if (_Parametros.ListKey())
                    {
                        // The table object's Cols itself becomes the result, so the caller holds
                        // the same record the lookup filled.
                        r = _Parametros.Cols;
                    }
                }
                else
                {
                    r = new TRegParametros { MsgError = "Conexión inválida" };
                }

                // No transaction was begun for this read, so closing the connection is the only
                // cleanup. An exception thrown earlier skips this Close.
                _Transaccion.Conexion.Close();

                return r;
            }
            catch (Exception E)
            {
                // The error record carries nothing but MsgError; callers tell it apart from a real
                // row by checking that field.
                r = new TRegParametros { MsgError = E.Message };
                WELVAVEX.Mensajes.Metodos.Save_Msg(this, E.Message, "Parametros_Consulta ");
                return r;
            }
        }

        /// <summary>
        /// Lists parameter rows matching pParam. An invalid connection, a false Listar or an
        /// exception each produce a list holding one record whose MsgError gives the reason.
        /// Callers should therefore inspect MsgError on the entries before treating them as data.
        /// </summary>
        public List<TRegParametros> Parametros_Listar(string pConexion, ParamFilter pParam)
        {
            List<TRegParametros> list = new List<TRegParametros>();

            try
            {
                if (ValidarConexion(pConexion))
                {
                    _Parametros = new WELVAVEX.Contabilidad.TParametros(_Transaccion.Conexion);
                    if (_Parametros.Listar(pParam))
                    {
                        // The table object's own ColsList instance is returned, not a copy.
                        list = _Parametros.ColsList;

                    }
                    else
                    {
                        TRegParametros r = new TRegParametros { MsgError = _Parametros.MsgError };
                        list.Add(r);
                    }
                }
                else
                {
                    TRegParametros r = new TRegParametros { MsgError = "Conexión inválida" };
                    list.Add(r);
                }

                _Transaccion.Conexion.Close();

                return list;
            }
            catch (Exception E)
            {
                _Transaccion.RollBack();

                TRegParametros r = new TRegParametros { MsgError = E.Message };
                // If the exception came after list was replaced by ColsList, for example from
                // Close, the error record is appended to those rows. For instance, three loaded
                // rows followed by a failing Close return four entries, with MsgError set only on
                // the last.
                list.Add(r);

                WELVAVEX.Mensajes.Metodos.Save_Msg(this, E.Message, "Parametros_Listar ");
                return list;
            }
        }

        /// <summary>
        /// Inserts a parameters row from the caller's record inside a transaction. Unlike the
        /// budget, dimension and subtype Guardar methods, success returns an empty string rather
        /// than a key, so "" means saved and any other text is an error.
        /// </summary>
        public string Parametros_Guardar(string pConexion, TRegParametros pParametros)
        {
            try
            {
                _Transaccion.BeginTransaction();

                string msgError = "";

                if (ValidarConexion(pConexion))
                {
                    _Parametros = new WELVAVEX.Contabilidad.TParametros(_Transaccion.Conexion);
                    _Parametros.Cols = pParametros;
                    if (!_Parametros.Guardar())
                    {
                        _Transaccion.RollBack();
                        return msgError = _Parametros.MsgError;
                    }
                    else
                    {
                        msgError = "";
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return msgError = "Conexión inválida";
                }

                // Reached only when Guardar succeeded; the insert is committed, then the
                // connection is closed.
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();

                return msgError;
            }
            catch (Exception E)
            {
                _Transaccion.RollBack();

                WELVAVEX.Mensajes.Metodos.Save_Msg(this, E.Message, "Parametros_Guardar ");
                return E.Message;
            }
        }

        /// <summary>
        /// Updates a parameters row and, in the same transaction, the general parameter named by
        /// pParametros.CedulaJuridicaLbl, writing CedulaJuridicaValor into it. Both changes commit
        /// together. If either Modificar fails or an exception is thrown, the transaction is rolled
        /// back and the error text is returned.
        /// </summary>
        public string Parametros_Modificar(string pConexion, TRegParametros pParametros)
        {
            try
            {
                _Transaccion.BeginTransaction();

                string msgError = "";

                if (ValidarConexion(pConexion))
                {
                    _Parametros = new WELVAVEX.Contabilidad.TParametros(_Transaccion.Conexion);
                    _Parametros.Cols = pParametros;
                    if (!_Parametros.Modificar())
                    {
                        _Transaccion.RollBack();
                        return msgError = _Parametros.MsgError;
                    }

                    // The general-parameter object is bound to the same transaction connection as
                    // _Parametros. Its update therefore falls inside the transaction begun above,
                    // and the rollback on its failure also discards the parameters update just
                    // made.
                    _ParamGrals = new WELVAVEX.Generales.TParamGenerales(_Transaccion.Conexion);
                    _ParamGrals.Cols.Parametro_Nombre = pParametros.CedulaJuridicaLbl;
                    // ListKey loads the existing general parameter by name. Its boolean result is
                    // not tested, so the outcome rests on the Modificar call below.
                    _ParamGrals.ListKey();
                    // These two fields are set after ListKey so that they are what Modificar
                    // writes, instead of being replaced by whatever the lookup put into Cols. For
                    // example, a stored value "X" and a CedulaJuridicaValor of "Y" leave
                    // Parametro_Valor as "Y" when Modificar runs.
                    _ParamGrals.Cols.Usuario_Modifica = pParametros.Usuario_Modifica;
                    _ParamGrals.Cols.Parametro_Valor = pParametros.CedulaJuridicaValor;
                    if (!_ParamGrals.Modificar())
                    {
                        _Transaccion.RollBack();
                        return msgError = _ParamGrals.MsgError;
                    }

                }
                else
                {
                    _Transaccion.RollBack();
                    return msgError = "Conexión inválida";
                }

                _Transaccion.Commit();
                _Transaccion.Conexion.Close();

                return msgError;
            }
            catch (Exception E)
            {
                _Transaccion.RollBack();

                WELVAVEX.Mensajes.Metodos.Save_Msg(this, E.Message, "Parametros_Modificar ");
                return E.Message;
            }
        }

        /// <summary>
        /// Deletes the parameters row keyed by company and entry type. Only those two columns are
        /// set, on a fresh record. Returns "" on success, otherwise the error text.
        /// </summary>
        public string Parametros_Eliminar(string pConexion, int pEmpresa, int pTipoAsiento)
        {
            try
            {
                _Transaccion.BeginTransaction();

                string msgError = "";

                if (ValidarConexion(pConexion))
                {
                    _Parametros = new WELVAVEX.Contabilidad.TParametros(_Transaccion.Conexion);
                    _Parametros.Cols.Empresa = pEmpresa;
                    _Parametros.Cols.TipoAsiento = pTipoAsiento;
                    if (!_Parametros.Eliminar())
                    {
                        _Transaccion.RollBack();
                        return msgError = _Parametros.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return msgError = "Conexión inválida";
                }

                _Transaccion.Commit();
                _Transaccion.Conexion.Close();

                return msgError;
            }
            catch (Exception E)
            {
                _Transaccion.RollBack();

                WELVAVEX.Mensajes.Metodos.Save_Msg(this, E.Message, "Parametros_Eliminar ");
                return E.Message;
            }
        }
        #endregion

        #region Presupuesto

        /// <summary>
        /// Reads the budget row keyed by company, account and cost centre. It has the same three
        /// outcomes as Parametros_Consulta: the loaded row, an empty record with no MsgError when
        /// nothing matches, or a record holding only MsgError.
        /// </summary>
        public TRegPresupuesto Presupuesto_Consulta(string pConexion, int pEmpresa, int pCuenta, int pCentro_Costo)
        {
            TRegPresupuesto r = new TRegPresupuesto();
            try
            {
                _Presupuesto = new WELVAVEX.Contabilidad.TPresupuesto(_Transaccion.Conexion);
               
                if (ValidarConexion(pConexion))
                {
                    // The three assignments below form the key that ListKey receives through Cols.
                    // A column left unset keeps the new record's default.
                    _Presupuesto = new WELVAVEX.Contabilidad.TPresupuesto(_Transaccion.Conexion);
                    _Presupuesto.Cols.Empresa = pEmpresa;
                    _Presupuesto.Cols.Cuenta = pCuenta;
                    _Presupuesto.Cols.Centro_Costo = pCentro_Costo;

                    if (_Presupuesto.ListKey())
                    {
                        // The filled Cols object itself is returned to the caller.
                        r = _Presupuesto.Cols;
                    }
                }
                else
                {
                    r = new TRegPresupuesto { MsgError = "Conexión inválida" };
                }

                // Only cleanup for this read; no transaction was opened.
                _Transaccion.Conexion.Close();

                return r;
            }
            catch (Exception E)
            {
                r = new TRegPresupuesto { MsgError = E.Message };
                WELVAVEX.Mensajes.Metodos.Save_Msg(this, E.Message, "Presupuesto_Consulta ");
                return r;
            }
        }

        /// <summary>
        /// Lists budget rows matching pParam. A failure comes back as a single record carrying
        /// MsgError, and a success returns the table object's own ColsList.
        /// </summary>
        public List<TRegPresupuesto> Presupuesto_Listar(string pConexion, ParamFilter pParam)
        {
            List<TRegPresupuesto> list = new List<TRegPresupuesto>();

            try
            {
                if (ValidarConexion(pConexion))
                {
                    _Presupuesto = new WELVAVEX.Contabilidad.TPresupuesto(_Transaccion.Conexion);
                    if (_Presupuesto.Listar(pParam))
                    {
                        list = _Presupuesto.ColsList;

                    }
                    else
                    {
                        TRegPresupuesto r = new TRegPresupuesto { MsgError = _Presupuesto.MsgError };
                        list.Add(r);

                    }
                }
                else
                {
                    TRegPresupuesto r = new TRegPresupuesto { MsgError = "Conexión inválida" };
                    list.Add(r);
                }

                _Transaccion.Conexion.Close();

                return list;
            }
            catch (Exception E)
            {
                _Transaccion.RollBack();

                TRegPresupuesto r = new TRegPresupuesto { MsgError = E.Message };
                // As in Parametros_Listar, a late exception appends its error record to any rows
                // already taken from ColsList.
                list.Add(r);

                WELVAVEX.Mensajes.Metodos.Save_Msg(this, E.Message, "Presupuesto_Listar ");
                return list;
            }
        }

        /// <summary>
        /// Inserts a budget row. On success the returned text is Cols.Cuenta, not an empty string:
        /// an account of 4101 gives "4101". Callers must therefore tell success from an error
        /// message by content, not by emptiness.
        /// </summary>
        public string Presupuesto_Guardar(string pConexion, TRegPresupuesto pPresupuesto)
        {
            try
            {
                _Transaccion.BeginTransaction();

                string msgError = "";

                if (ValidarConexion(pConexion))
                {
                    _Presupuesto = new WELVAVEX.Contabilidad.TPresupuesto(_Transaccion.Conexion);
                    _Presupuesto.Cols = pPresupuesto;
                    if (!_Presupuesto.Guardar())
                    {
                        _Transaccion.RollBack();
                        return msgError = _Presupuesto.MsgError;
                    }
                    else
                    {
                        // Cuenta is read from Cols as Guardar left it, after a successful save.
                        msgError = _Presupuesto.Cols.Cuenta.ToString();
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return msgError = "Conexión inválida";
                }

                // The save is committed only after the success string has been prepared; the
                // connection is closed afterwards.
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();

                return msgError;
            }
            catch (Exception E)
            {
                _Transaccion.RollBack();

                WELVAVEX.Mensajes.Metodos.Save_Msg(this, E.Message, "Presupuesto_Guardar ");
                return E.Message;
            }
        }

        /// <summary>
        /// Updates a budget row from the caller's record. Returns "" on success, otherwise the
        /// failure text from the table object, the connection check or the exception.
        /// </summary>
        public string Presupuesto_Modificar(string pConexion, TRegPresupuesto pPresupuesto)
        {
            try
            {
                _Transaccion.BeginTransaction();

                string msgError = "";

                if (ValidarConexion(pConexion))
                {
                    _Presupuesto = new WELVAVEX.Contabilidad.TPresupuesto(_Transaccion.Conexion);
                    _Presupuesto.Cols = pPresupuesto;
                    if (!_Presupuesto.Modificar())
                    {
                        _Transaccion.RollBack();
                        return msgError = _Presupuesto.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return msgError = "Conexión inválida";
                }

                _Transaccion.Commit();
                _Transaccion.Conexion.Close();

                return msgError;
            }
            catch (Exception E)
            {
                _Transaccion.RollBack();

                WELVAVEX.Mensajes.Metodos.Save_Msg(this, E.Message, "Presupuesto_Modificar ");
                return E.Message;
            }
        }

        /// <summary>
        /// Deletes the budget row keyed by company, account and cost centre, set on a fresh record.
        /// Returns "" on success.
        /// </summary>
        public string Presupuesto_Eliminar(string pConexion, int pEmpresa, int pCuenta, int pCentro_Costo)
        {
            try
            {
                _Transaccion.BeginTransaction();

                string msgError = "";

                if (ValidarConexion(pConexion))
                {
                    _Presupuesto = new WELVAVEX.Contabilidad.TPresupuesto(_Transaccion.Conexion);
                    _Presupuesto.Cols.Empresa = pEmpresa;
                    _Presupuesto.Cols.Cuenta = pCuenta;
                    _Presupuesto.Cols.Centro_Costo = pCentro_Costo;
                    // A false result rolls back and returns the table object's message. Nothing of
                    // this delete is committed in that case.
                    if (!_Presupuesto.Eliminar())
                    {
                        _Transaccion.RollBack();
                        return msgError = _Presupuesto.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return msgError = "Conexión inválida";
                }

                _Transaccion.Commit();
                _Transaccion.Conexion.Close();

                return msgError;
            }
            catch (Exception E)
            {
                _Transaccion.RollBack();

                WELVAVEX.Mensajes.Metodos.Save_Msg(this, E.Message, "Presupuesto_Eliminar ");
                return E.Message;
            }
        }
        #endregion

        #region PresupuestoHist

        /// <summary>
        /// Reads one budget history row by a five-part key: company, period start, period end,
        /// account and cost centre. The outcomes mirror Presupuesto_Consulta; an empty record with
        /// no MsgError means no match.
        /// </summary>
        public TRegPresupuestoHist PresupuestoHist_Consulta(string pConexion, int pEmpresa, DateTime pInicioPeriodo, DateTime pFinPeriodo, int pCuenta, int pCentro_Costo)
        {
            TRegPresupuestoHist r = new TRegPresupuestoHist();
            try
            {
                _PresupuestoHist = new WELVAVEX.Contabilidad.TPresupuestoHist(_Transaccion.Conexion);

                if (ValidarConexion(pConexion))
                {
                    _PresupuestoHist = new WELVAVEX.Contabilidad.TPresupuestoHist(_Transaccion.Conexion);
                    _PresupuestoHist.Cols.Empresa = pEmpresa;
                    _PresupuestoHist.Cols.InicioPeriodo = pInicioPeriodo;
                    _PresupuestoHist.Cols.FinPeriodo = pFinPeriodo;
                    _PresupuestoHist.Cols.Cuenta = pCuenta;
                    _PresupuestoHist.Cols.Centro_Costo = pCentro_Costo;

                    // All five key columns are assigned before this call, so the lookup sees the
                    // full key passed by the caller.
                    if (_PresupuestoHist.ListKey())
                    {
                        r = _PresupuestoHist.Cols;
                    }
                }
                else
                {
                    r = new TRegPresupuestoHist { MsgError = "Conexión inválida" };
                }

                _Transaccion.Conexion.Close();

                return r;
            }
            catch (Exception E)
            {
                r = new TRegPresupuestoHist { MsgError = E.Message };
                WELVAVEX.Mensajes.Metodos.Save_Msg(this, E.Message, "PresupuestoHist_Consulta ");
                return r;
            }
        }

        /// <summary>
        /// Lists budget history rows for pParam, using the same single-error-record convention as
        /// the other Listar methods.
        /// </summary>
        public List<TRegPresupuestoHist> PresupuestoHist_Listar(string pConexion, ParamFilter pParam)
        {
            List<TRegPresupuestoHist> list = new List<TRegPresupuestoHist>();

            try
            {
                if (ValidarConexion(pConexion))
                {
                    _PresupuestoHist = new WELVAVEX.Contabilidad.TPresupuestoHist(_Transaccion.Conexion);
                    if (_PresupuestoHist.Listar(pParam))
                    {
                        // The returned list is the table object's own instance.
                        list = _PresupuestoHist.ColsList;

                    }
                    else
                    {
                        TRegPresupuestoHist r = new TRegPresupuestoHist { MsgError = _PresupuestoHist.MsgError };
                        list.Add(r);
                    }
                }
                else
                {
                    TRegPresupuestoHist r = new TRegPresupuestoHist { MsgError = "Conexión inválida" };
                    list.Add(r);
                }

                _Transaccion.Conexion.Close();

                return list;
            }
            catch (Exception E)
            {
                _Transaccion.RollBack();

                TRegPresupuestoHist r = new TRegPresupuestoHist { MsgError = E.Message };
                list.Add(r);

                WELVAVEX.Mensajes.Metodos.Save_Msg(this, E.Message, "PresupuestoHist_Listar ");
                return list;
            }
        }

        /// <summary>
        /// Inserts a budget history row. As with Presupuesto_Guardar, success returns Cols.Cuenta
        /// as text, so account 5200 gives "5200", while failures return the error message.
        /// </summary>
        public string PresupuestoHist_Guardar(string pConexion, TRegPresupuestoHist pPresupuestoHist)
        {
            try
            {
                _Transaccion.BeginTransaction();

                string msgError = "";

                if (ValidarConexion(pConexion))
                {
                    _PresupuestoHist = new WELVAVEX.Contabilidad.TPresupuestoHist(_Transaccion.Conexion);
                    _PresupuestoHist.Cols = pPresupuestoHist;
                    if (!_PresupuestoHist.Guardar())
                    {
                        _Transaccion.RollBack();
                        return msgError = _PresupuestoHist.MsgError;
                    }
                    else
                    {
                        // Taken from Cols after Guardar succeeded; this value becomes the method's
                        // return on commit.
                        msgError = _PresupuestoHist.Cols.Cuenta.ToString();
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return msgError = "Conexión inválida";
                }

                _Transaccion.Commit();
                _Transaccion.Conexion.Close();

                return msgError;
            }
            catch (Exception E)
            {
                _Transaccion.RollBack();

                WELVAVEX.Mensajes.Metodos.Save_Msg(this, E.Message, "PresupuestoHist_Guardar ");
                return E.Message;
            }
        }

        /// <summary>
        /// Updates a budget history row from the caller's record. Returns "" on success.
        /// </summary>
        public string PresupuestoHist_Modificar(string pConexion, TRegPresupuestoHist pPresupuestoHist)
        {
            try
            {
                _Transaccion.BeginTransaction();

                string msgError = "";

                if (ValidarConexion(pConexion))
                {
                    _PresupuestoHist = new WELVAVEX.Contabilidad.TPresupuestoHist(_Transaccion.Conexion);
                    _PresupuestoHist.Cols = pPresupuestoHist;
                    if (!_PresupuestoHist.Modificar())
                    {
                        _Transaccion.RollBack();
                        return msgError = _PresupuestoHist.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return msgError = "Conexión inválida";
                }

                _Transaccion.Commit();
                _Transaccion.Conexion.Close();

                return msgError;
            }
            catch (Exception E)
            {
                _Transaccion.RollBack();

                WELVAVEX.Mensajes.Metodos.Save_Msg(this, E.Message, "PresupuestoHist_Modificar ");
                return E.Message;
            }
        }

        /// <summary>
        /// Deletes the budget history row matching all five key values, which are set on a fresh
        /// record. Returns "" on success.
        /// </summary>
        public string PresupuestoHist_Eliminar(string pConexion, int pEmpresa, DateTime pInicioPeriodo, DateTime pFinPeriodo, int pCuenta, int pCentro_Costo)
        {
            try
            {
                _Transaccion.BeginTransaction();

                string msgError = "";

                if (ValidarConexion(pConexion))
                {
                    _PresupuestoHist = new WELVAVEX.Contabilidad.TPresupuestoHist(_Transaccion.Conexion);
                    _PresupuestoHist.Cols.Empresa = pEmpresa;
                    _PresupuestoHist.Cols.InicioPeriodo = pInicioPeriodo;
                    _PresupuestoHist.Cols.FinPeriodo = pFinPeriodo;
                    _PresupuestoHist.Cols.Cuenta = pCuenta;
                    _PresupuestoHist.Cols.Centro_Costo = pCentro_Costo;
                    // A false result rolls back and returns the table object's message instead of
                    // committing.
                    if (!_PresupuestoHist.Eliminar())
                    {
                        _Transaccion.RollBack();
                        return msgError = _PresupuestoHist.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return msgError = "Conexión inválida";
                }

                _Transaccion.Commit();
                _Transaccion.Conexion.Close();

                return msgError;
            }
            catch (Exception E)
            {
                _Transaccion.RollBack();

                WELVAVEX.Mensajes.Metodos.Save_Msg(this, E.Message, "PresupuestoHist_Eliminar ");
                return E.Message;
            }
        }
        #endregion

        #region SAPDimensiones
        
        /// <summary>
        /// Reads an SAP dimension row keyed by company and Dimension_ID. Returns the loaded row, an
        /// empty record when nothing is found, or a record carrying only MsgError.
        /// </summary>
        public TRegSAPDimensiones SAPDimensiones_Consulta(string pConexion, int pEmpresa, int pDimension_ID)
        {
            TRegSAPDimensiones r = new TRegSAPDimensiones();
            try
            {
                _SAPDimensiones = new WELVAVEX.Contabilidad.TSAPDimensiones(_Transaccion.Conexion);

                if (ValidarConexion(pConexion))
                {
                    // Rebuilt after ValidarConexion so that it binds to the connection as it
                    // stands at this point.
                    _SAPDimensiones = new WELVAVEX.Contabilidad.TSAPDimensiones(_Transaccion.Conexion);
                    _SAPDimensiones.Cols.Empresa = pEmpresa;
                    _SAPDimensiones.Cols.Dimension_ID = pDimension_ID;

                    if (_SAPDimensiones.ListKey())
                    {
                        r = _SAPDimensiones.Cols;
                    }
                }
                else
                {
                    r = new TRegSAPDimensiones { MsgError = "Conexión inválida" };
                }

                _Transaccion.Conexion.Close();

                return r;
            }
            catch (Exception E)
            {
                r = new TRegSAPDimensiones { MsgError = E.Message };
                WELVAVEX.Mensajes.Metodos.Save_Msg(this, E.Message, "SAPDimensiones_Consulta ");
                return r;
            }
        }

        /// <summary>
        /// Lists SAP dimension rows for pParam. Errors come back as one record with MsgError set.
        /// </summary>
        public List<TRegSAPDimensiones> SAPDimensiones_Listar(string pConexion, ParamFilter pParam)
        {
            List<TRegSAPDimensiones> list = new List<TRegSAPDimensiones>();

            try
            {
                if (ValidarConexion(pConexion))
                {
                    _SAPDimensiones = new WELVAVEX.Contabilidad.TSAPDimensiones(_Transaccion.Conexion);
                    if (_SAPDimensiones.Listar(pParam))
                    {
                        list = _SAPDimensiones.ColsList;

                    }
                    else
                    {
                        TRegSAPDimensiones r = new TRegSAPDimensiones { MsgError = _SAPDimensiones.MsgError };
                        list.Add(r);
                    }
                }
                else
                {
                    TRegSAPDimensiones r = new TRegSAPDimensiones { MsgError = "Conexión inválida" };
                    list.Add(r);
                }

                _Transaccion.Conexion.Close();

                return list;
            }
            catch (Exception E)
            {
                _Transaccion.RollBack();

                TRegSAPDimensiones r = new TRegSAPDimensiones { MsgError = E.Message };
                list.Add(r);

                WELVAVEX.Mensajes.Metodos.Save_Msg(this, E.Message, "SAPDimensiones_Listar ");
                return list;
            }
        }

        /// <summary>
        /// Inserts an SAP dimension row. Success returns Cols.Dimension_ID as text, for example "3"
        /// for dimension 3, so a non-empty result does not by itself signal an error.
        /// </summary>
        public string SAPDimensiones_Guardar(string pConexion, TRegSAPDimensiones pSAPDimensiones)
        {
            try
            {
                _Transaccion.BeginTransaction();

                string msgError = "";

                if (ValidarConexion(pConexion))
                {
                    _SAPDimensiones = new WELVAVEX.Contabilidad.TSAPDimensiones(_Transaccion.Conexion);
                    _SAPDimensiones.Cols = pSAPDimensiones;
                    if (!_SAPDimensiones.Guardar())
                    {
                        _Transaccion.RollBack();
                        return msgError = _SAPDimensiones.MsgError;
                    }
                    else
                    {
                        // Dimension_ID is read from Cols as Guardar left it.
                        msgError = _SAPDimensiones.Cols.Dimension_ID.ToString();
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return msgError = "Conexión inválida";
                }

                _Transaccion.Commit();
                _Transaccion.Conexion.Close();

                return msgError;
            }
            catch (Exception E)
            {
                _Transaccion.RollBack();

                WELVAVEX.Mensajes.Metodos.Save_Msg(this, E.Message, "SAPDimensiones_Guardar ");
                return E.Message;
            }
        }

        /// <summary>
        /// Updates an SAP dimension row from the caller's record. Returns "" on success.
        /// </summary>
        public string SAPDimensiones_Modificar(string pConexion, TRegSAPDimensiones pSAPDimensiones)
        {
            try
            {
                _Transaccion.BeginTransaction();

                string msgError = "";

                if (ValidarConexion(pConexion))
                {
                    _SAPDimensiones = new WELVAVEX.Contabilidad.TSAPDimensiones(_Transaccion.Conexion);
                    _SAPDimensiones.Cols = pSAPDimensiones;
                    if (!_SAPDimensiones.Modificar())
                    {
                        _Transaccion.RollBack();
                        return msgError = _SAPDimensiones.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return msgError = "Conexión inválida";
                }

                _Transaccion.Commit();
                _Transaccion.Conexion.Close();

                return msgError;
            }
            catch (Exception E)
            {
                _Transaccion.RollBack();

                WELVAVEX.Mensajes.Metodos.Save_Msg(this, E.Message, "SAPDimensiones_Modificar ");
                return E.Message;
            }
        }

        /// <summary>
        /// Deletes by company and Dimension_ID, set on a fresh record. Returns "" on success.
        /// </summary>
        public string SAPDimensiones_Eliminar(string pConexion, int pEmpresa, int pDimension_ID)
        {
            try
            {
                _Transaccion.BeginTransaction();

                string msgError = "";

                if (ValidarConexion(pConexion))
                {
                    _SAPDimensiones = new WELVAVEX.Contabilidad.TSAPDimensiones(_Transaccion.Conexion);
                    _SAPDimensiones.Cols.Empresa = pEmpresa;
                    _SAPDimensiones.Cols.Dimension_ID = pDimension_ID;
                    if (!_SAPDimensiones.Eliminar())
                    {
                        _Transaccion.RollBack();
                        return msgError = _SAPDimensiones.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return msgError = "Conexión inválida";
                }

                _Transaccion.Commit();
                _Transaccion.Conexion.Close();

                return msgError;
            }
            catch (Exception E)
            {
                _Transaccion.RollBack();

                WELVAVEX.Mensajes.Metodos.Save_Msg(this, E.Message, "SAPDimensiones_Eliminar ");
                return E.Message;
            }
        }
        #endregion

        #region SubTiposCuentas
        /// <summary>
        /// Reads an account subtype by its single ID column, with the same outcomes as the other
        /// Consulta methods. Exceptions are logged under the tag "Cuentas_Consulta ", not the
        /// method's own name.
        /// </summary>
        public TRegSubTiposCuentas SubTiposCuentas_Consulta(string pConexion, int pID)
        {
            TRegSubTiposCuentas r = new TRegSubTiposCuentas();
            try
            {
                _SubTiposCuentas = new TSubTiposCuentas(_Transaccion.Conexion);

                if (ValidarConexion(pConexion))
                {
                    // The ID is the whole key; ListKey receives it through Cols.
                    _SubTiposCuentas = new TSubTiposCuentas(_Transaccion.Conexion);
                    _SubTiposCuentas.Cols.ID = pID;

                    if (_SubTiposCuentas.ListKey())
                    {
                        r = _SubTiposCuentas.Cols;
                    }
                }
                else
                {
                    r = new TRegSubTiposCuentas { MsgError = "Conexión inválida" };
                }

                _Transaccion.Conexion.Close();

                return r;
            }
            catch (Exception E)
            {
                r = new TRegSubTiposCuentas { MsgError = E.Message };
                WELVAVEX.Mensajes.Metodos.Save_Msg(this, E.Message, "Cuentas_Consulta ");
                return r;
            }
        }

        /// <summary>
        /// Lists account subtypes for pParam, returning one MsgError record on failure. Exceptions
        /// are logged under "Cuentas_Listar ".
        /// </summary>
        public List<TRegSubTiposCuentas> SubTiposCuentas_Listar(string pConexion, ParamFilter pParam)
        {
            List<TRegSubTiposCuentas> list = new List<TRegSubTiposCuentas>();

            try
            {
                if (ValidarConexion(pConexion))
                {
                    _SubTiposCuentas = new TSubTiposCuentas(_Transaccion.Conexion);
                    if (_SubTiposCuentas.Listar(pParam))
                    {
                        list = _SubTiposCuentas.ColsList;

                    }
                    else
                    {
                        TRegSubTiposCuentas r = new TRegSubTiposCuentas { MsgError = _SubTiposCuentas.MsgError };
                        list.Add(r);
                    }
                }
                else
                {
                    TRegSubTiposCuentas r = new TRegSubTiposCuentas { MsgError = "Conexión inválida" };
                    list.Add(r);
                }

                _Transaccion.Conexion.Close();

                return list;
            }
            catch (Exception E)
            {
                _Transaccion.RollBack();

                TRegSubTiposCuentas r = new TRegSubTiposCuentas { MsgError = E.Message };
                list.Add(r);

                WELVAVEX.Mensajes.Metodos.Save_Msg(this, E.Message, "Cuentas_Listar ");
                return list;
            }
        }

        /// <summary>
        /// Inserts an account subtype. Success returns Cols.ID as text, for example "12", and
        /// failures return the error message. Exceptions are logged under "Cuentas_Guardar ".
        /// </summary>
        public string SubTiposCuentas_Guardar(string pConexion, TRegSubTiposCuentas pCuentas)
        {
            try
            {
                _Transaccion.BeginTransaction();

                string msgError = "";

                if (ValidarConexion(pConexion))
                {
                    _SubTiposCuentas = new TSubTiposCuentas(_Transaccion.Conexion);
                    _SubTiposCuentas.Cols = pCuentas;
                    if (!_SubTiposCuentas.Guardar())
                    {
                        _Transaccion.RollBack();
                        return msgError = _SubTiposCuentas.MsgError;
                    }
                    else
                    {
                        // ID is read from Cols after Guardar succeeded and becomes the return
                        // value once the commit runs.
                        msgError = _SubTiposCuentas.Cols.ID.ToString();
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return msgError = "Conexión inválida";
                }

                _Transaccion.Commit();
                _Transaccion.Conexion.Close();

                return msgError;
            }
            catch (Exception E)
            {
                _Transaccion.RollBack();

                WELVAVEX.Mensajes.Metodos.Save_Msg(this, E.Message, "Cuentas_Guardar ");
                return E.Message;
            }
        }
        #endregion
    }
}
