/*
 * Acts as the business-layer entry point for payroll setup tables: employee provisions, provision
 * definitions, job positions, distribution ranges, income ranges and garnishment ranges. Every
 * method follows the same path: check the connection string with ValidarConexion, build a fresh
 * table object from the WELVAVEX.Planillas namespace on the shared _Transaccion connection, load
 * or fill its Cols record, then call ListKey, Listar, Guardar, Modificar or Eliminar. Write
 * methods wrap that call in a transaction that is begun first and committed before the connection
 * is closed, and they return error text instead of throwing. Read methods run without a
 * transaction and report failures through the MsgError field of the returned records.
 */
using System;
using System.Collections.Generic;
using WELVAVEX.AccesoTablas;


namespace WELVAVEX.ControlBusiness
{
    public partial class TPlanilla : TControlBusiness
    {
        #region ProvEmpleado

        /// <summary>
        /// Saves one employee provision record and returns its Provision value as text on success.
        /// On failure it returns the table object's MsgError, "Conexión inválida" or the exception
        /// message, so the return value is never empty and callers must tell success from failure
        /// by its content.
        /// </summary>
        public string ProvEmpleado_Guardar(string pConexion, TRegProvEmpleado pProvEmpleado)
        {
            try
            {
                // The transaction starts before the connection is checked, so every early return,
                // including the invalid-connection branch, has an open transaction to roll back.
                _Transaccion.BeginTransaction();
                string mResult = "";
                if (ValidarConexion(pConexion))
                {
                    // Each call builds a new table object on the transaction's connection and
                    // stores it in the shared _ProvEmpleado field, replacing whatever an earlier
                    // call left there.
                    _ProvEmpleado = new WELVAVEX.Planillas.TProvEmpleado(_Transaccion.Conexion);
                    _ProvEmpleado.Cols = pProvEmpleado;
                    if (!_ProvEmpleado.Guardar())
                    {
                        _Transaccion.RollBack();
                        return mResult = _ProvEmpleado.MsgError;
                    }
                    // Provision is read back from Cols after Guardar succeeds, so the returned
                    // text is whatever value the record holds once the save has run.
                    mResult = _ProvEmpleado.Cols.Provision.ToString();
                }
                else
                {
                    _Transaccion.RollBack();
                    return mResult = "Conexión inválida";
                }
                // Commit comes before Close. This success path is the only one in the method that
                // explicitly closes the connection.
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return mResult;
            }
            catch (System.Exception ex)
            {
                // Any exception rolls back the whole save, records the message with the method
                // name as a tag through Save_Msg, and returns the same message text to the caller.
                _Transaccion.RollBack();
                WELVAVEX.Mensajes.Metodos.Save_Msg(this, ex.Message, "ProvEmpleado_Guardar ");
                return ex.Message;
            }
        }
        /// <summary>
        /// Updates one employee provision from the record passed in. Returns an empty string on
        /// success and error text otherwise, so an empty result means the update was committed.
        /// </summary>
        public string ProvEmpleado_Modificar(string pConexion, TRegProvEmpleado pProvEmpleado)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string mResult = "";
                if (ValidarConexion(pConexion))
                {
                    // The caller's record becomes Cols as it is, so Modificar works on exactly the
                    // values the caller supplied, key fields included.
                    _ProvEmpleado = new WELVAVEX.Planillas.TProvEmpleado(_Transaccion.Conexion);
                    _ProvEmpleado.Cols = pProvEmpleado;
                    if (!_ProvEmpleado.Modificar())
                    {
                        _Transaccion.RollBack();
                        return mResult = _ProvEmpleado.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return mResult = "Conexión inválida";
                }
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return mResult;
            }
            catch (System.Exception ex)
            {
                _Transaccion.RollBack();
                WELVAVEX.Mensajes.Metodos.Save_Msg(this, ex.Message, "ProvEmpleado_Modificar ");
                return ex.Message;
            }
        }
        /// <summary>
        /// Deletes one employee provision identified by seven values: company, employee, provision,
        /// payroll type, payroll number, month and year. Returns an empty string when the deletion
        /// commits, or error text when it fails.
        /// </summary>
        public string ProvEmpleado_Eliminar(string pConexion, int pEmpresa, int pEmpleado, int pProvision, int pTipoPlanilla, int pNumNomina, int pMes, int pAno)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string mResult = "";
                if (ValidarConexion(pConexion))
                {
                    _ProvEmpleado = new WELVAVEX.Planillas.TProvEmpleado(_Transaccion.Conexion);
                    // Only the key columns are set on the fresh Cols record before Eliminar, so
                    // the delete relies only on these seven values, and each one must match for
                    // the intended row to be targeted.
                    _ProvEmpleado.Cols.Empresa = pEmpresa;
                    _ProvEmpleado.Cols.Empleado = pEmpleado;
                    _ProvEmpleado.Cols.Provision = pProvision;
                    _ProvEmpleado.Cols.TipoPlanilla = pTipoPlanilla;
                    _ProvEmpleado.Cols.NumNomina = pNumNomina;
                    _ProvEmpleado.Cols.Mes = pMes;
                    _ProvEmpleado.Cols.Ano = pAno;
                    if (!_ProvEmpleado.Eliminar())
                    {
                        _Transaccion.RollBack();
                        return mResult = _ProvEmpleado.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return mResult = "Conexión inválida";
                }
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return mResult;
            }
            catch (System.Exception ex)
            {
                _Transaccion.RollBack();
                WELVAVEX.Mensajes.Metodos.Save_Msg(this, ex.Message, "ProvEmpleado_Eliminar ");
                return ex.Message;
            }
        }
        #endregion

        #region Provisiones

        /// <summary>
        /// Reads one provision definition by company and id. No transaction is opened, so the
        /// lookup runs on the transaction's connection as it stands. Errors come back inside the
        /// returned record's MsgError rather than as a string.
        /// </summary>
        public TRegProvisiones Provisiones_Consulta(string pConexion, int pEmpresa, int pid)
        {
            TRegProvisiones mResult = new TRegProvisiones();
            try
            {
                _Provisiones = new WELVAVEX.Planillas.TProvisiones(_Transaccion.Conexion);
                if (ValidarConexion(pConexion))
                {
                    _Provisiones = new WELVAVEX.Planillas.TProvisiones(_Transaccion.Conexion);
                    // The composite key is company plus id. ListKey uses these two Cols fields to
                    // find and load the row.
                    _Provisiones.Cols.Empresa =pEmpresa;
                    _Provisiones.Cols.id =pid;
                    if (_Provisiones.ListKey())
                    {
                        // When the row is found, the table object's own Cols record is handed
                        // back, and the empty record created at the top is discarded.
                        mResult = _Provisiones.Cols;
                    }
                    else
                    {
                        // When the lookup fails, the empty record is returned with only MsgError
                        // filled in, so callers should check MsgError before trusting the other
                        // fields.
                        mResult.MsgError = _Provisiones.MsgError;
                    }
                }
                else
                {
                    mResult = new TRegProvisiones { MsgError = "Conexión inválida" };
                }
                _Transaccion.Conexion.Close();
                return mResult;
            }
            catch (System.Exception ex)
            {
                // A new record carries the exception text. The catch does not roll back, because
                // this method never begins a transaction.
                mResult = new TRegProvisiones { MsgError = ex.Message };
                WELVAVEX.Mensajes.Metodos.Save_Msg(this, ex.Message, "Provisiones_Consulta ");
                return mResult;
            }
        }
        /// <summary>
        /// Lists provision definitions matching the filter. The result is always a list: either the
        /// rows Listar produced, or a single record whose MsgError holds the failure text. Callers
        /// can detect errors by checking the first element's MsgError.
        /// </summary>
        public List<TRegProvisiones> Provisiones_Listar(string pConexion, ParamFilter pParam)
        {
            List<TRegProvisiones> mResult = new List<TRegProvisiones>();
            try
            {
                if (ValidarConexion(pConexion))
                {
                    _Provisiones = new WELVAVEX.Planillas.TProvisiones(_Transaccion.Conexion);
                    if (_Provisiones.Listar(pParam))
                    {
                        // The list object held by the table object becomes the result, so what the
                        // caller receives is ColsList as Listar left it.
                        mResult = _Provisiones.ColsList;
                    }
                    else
                    {
                        // A failed listing is reported as a one-element list instead of an empty
                        // one, so an empty list means the listing succeeded and matched no rows.
                        TRegProvisiones vRec = new TRegProvisiones();
                        vRec.MsgError = _Provisiones.MsgError;
                        mResult.Add(vRec);
                    }
                }
                else
                {
                    TRegProvisiones vRec = new TRegProvisiones();
                    vRec.MsgError = "Conexión inválida";
                    mResult.Add(vRec);
                }
                _Transaccion.Conexion.Close();
                return mResult;
            }
            catch (System.Exception ex)
            {
                // The catch rolls back, logs the exception, and appends an error record to
                // whatever mResult already holds at that point.
                _Transaccion.RollBack();
                TRegProvisiones vRec = new TRegProvisiones();
                vRec.MsgError = ex.Message;
                mResult.Add(vRec);
                WELVAVEX.Mensajes.Metodos.Save_Msg(this, ex.Message, "Provisiones_Listar ");
                return mResult;
            }
        }
        /// <summary>
        /// Creates a provision definition and returns its id as text after commit. Error text is
        /// returned for an invalid connection, a failed Guardar, or an exception.
        /// </summary>
        public string Provisiones_Guardar(string pConexion, TRegProvisiones pProvisiones)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string mResult = "";
                if (ValidarConexion(pConexion))
                {
                    _Provisiones = new WELVAVEX.Planillas.TProvisiones(_Transaccion.Conexion);
                    _Provisiones.Cols = pProvisiones;
                    if (!_Provisiones.Guardar())
                    {
                        _Transaccion.RollBack();
                        return mResult = _Provisiones.MsgError;
                    }
                    // The id is taken from Cols after Guardar. If the caller left id unset, the
                    // returned text is whatever value the record holds after the save.
                    mResult = _Provisiones.Cols.id.ToString();
                }
                else
                {
                    _Transaccion.RollBack();
                    return mResult = "Conexión inválida";
                }
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return mResult;
            }
            catch (System.Exception ex)
            {
                _Transaccion.RollBack();
                WELVAVEX.Mensajes.Metodos.Save_Msg(this, ex.Message, "Provisiones_Guardar ");
                return ex.Message;
            }
        }
        /// <summary>
        /// Updates a provision definition with the caller's record inside a transaction. Returns an
        /// empty string on success and error text otherwise.
        /// </summary>
        public string Provisiones_Modificar(string pConexion, TRegProvisiones pProvisiones)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string mResult = "";
                if (ValidarConexion(pConexion))
                {
                    _Provisiones = new WELVAVEX.Planillas.TProvisiones(_Transaccion.Conexion);
                    _Provisiones.Cols = pProvisiones;
                    if (!_Provisiones.Modificar())
                    {
                        _Transaccion.RollBack();
                        return mResult = _Provisiones.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return mResult = "Conexión inválida";
                }
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return mResult;
            }
            catch (System.Exception ex)
            {
                _Transaccion.RollBack();
                WELVAVEX.Mensajes.Metodos.Save_Msg(this, ex.Message, "Provisiones_Modificar ");
                return ex.Message;
            }
        }
        /// <summary>
        /// Deletes a provision definition by company and id, but first refuses when employee
        /// provision rows still refer to it. Both the check and the delete run on the same
        /// transaction's connection.
        /// </summary>
        public string Provisiones_Eliminar(string pConexion, int pEmpresa, int pid)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string mResult = "";
                if (ValidarConexion(pConexion))
                {
                    // The filter reuses ParamFilter with Empresa and Provision set, so the
                    // employee-provision listing is limited to rows for this company and this
                    // provision id.
                    ParamFilter vParam = new ParamFilter();
                    vParam.Empresa = pEmpresa;
                    vParam.Provision = pid;

                    _ProvEmpleado = new WELVAVEX.Planillas.TProvEmpleado(_Transaccion.Conexion);
                    if (_ProvEmpleado.Listar(vParam))
                    {
                        // Deletion is blocked only when the listing succeeds and returns at least
                        // one row. In that case the transaction is rolled back and a Spanish
                        // message saying associated documents exist is returned.
                        if (_ProvEmpleado.ColsList.Count > 0)
                        {
                            _Transaccion.RollBack();
                            return mResult = "Existen documentos asociados, no se puede eliminar la provisión";
                        }
                    }

                    // The provision table object is built only after the dependency check, and
                    // only its key fields are set before Eliminar.
                    _Provisiones = new WELVAVEX.Planillas.TProvisiones(_Transaccion.Conexion);
                    _Provisiones.Cols.Empresa = pEmpresa;
                    _Provisiones.Cols.id = pid;
                    if (!_Provisiones.Eliminar())
                    {
                        _Transaccion.RollBack();
                        return mResult = _Provisiones.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return mResult = "Conexión inválida";
                }
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return mResult;
            }
            catch (System.Exception ex)
            {
                _Transaccion.RollBack();
                WELVAVEX.Mensajes.Metodos.Save_Msg(this, ex.Message, "Provisiones_Eliminar ");
                return ex.Message;
            }
        }
        #endregion
        #region Puestos Empleados

        /// <summary>
        /// Reads one job position by id alone, with no company in the key, and returns the loaded
        /// record. On failure it returns an empty record with MsgError set.
        /// </summary>
        public TRegPuestos Puestos_Consulta(string pConexion, int pid)
        {
            TRegPuestos mResult = new TRegPuestos();
            try
            {
                _Puestos = new WELVAVEX.Planillas.TPuestos(_Transaccion.Conexion);
                if (ValidarConexion(pConexion))
                {
                    _Puestos = new WELVAVEX.Planillas.TPuestos(_Transaccion.Conexion);
                    // Only id is set before ListKey, so the lookup depends on that single field.
                    _Puestos.Cols.id = pid;
                    if (_Puestos.ListKey())
                    {
                        mResult = _Puestos.Cols;
                    }
                    else
                    {
                        mResult.MsgError = _Puestos.MsgError;
                    }
                }
                else
                {
                    mResult = new TRegPuestos { MsgError = "Conexión inválida" };
                }
                _Transaccion.Conexion.Close();
                return mResult;
            }
            catch (System.Exception ex)
            {
                mResult = new TRegPuestos { MsgError = ex.Message };
                WELVAVEX.Mensajes.Metodos.Save_Msg(this, ex.Message, "Puestos_Consulta ");
                return mResult;
            }
        }
        /// <summary>
        /// Lists job positions for the filter, using the same convention as the other list methods:
        /// the row list on success, or a one-element list carrying MsgError on failure.
        /// </summary>
        public List<TRegPuestos> Puestos_Listar(string pConexion, ParamFilter pParam)
        {
            List<TRegPuestos> mResult = new List<TRegPuestos>();
            try
            {
                if (ValidarConexion(pConexion))
                {
                    _Puestos = new WELVAVEX.Planillas.TPuestos(_Transaccion.Conexion);
                    if (_Puestos.Listar(pParam))
                    {
                        mResult = _Puestos.ColsList;
                    }
                    else
                    {
                        TRegPuestos vRec = new TRegPuestos();
                        vRec.MsgError = _Puestos.MsgError;
                        mResult.Add(vRec);
                    }
                }
                else
                {
                    TRegPuestos vRec = new TRegPuestos();
                    vRec.MsgError = "Conexión inválida";
                    mResult.Add(vRec);
                }
                _Transaccion.Conexion.Close();
                return mResult;
            }
            catch (System.Exception ex)
            {
                _Transaccion.RollBack();
                TRegPuestos vRec = new TRegPuestos();
                vRec.MsgError = ex.Message;
                mResult.Add(vRec);
                WELVAVEX.Mensajes.Metodos.Save_Msg(this, ex.Message, "Puestos_Listar ");
                return mResult;
            }
        }
        /// <summary>
        /// Creates a job position and, after commit, returns its id read back from Cols. On failure
        /// it returns the error text.
        /// </summary>
        public string Puestos_Guardar(string pConexion, TRegPuestos pPuestos)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string mResult = "";
                if (ValidarConexion(pConexion))
                {
                    _Puestos = new WELVAVEX.Planillas.TPuestos(_Transaccion.Conexion);
                    _Puestos.Cols = pPuestos;
                    if (!_Puestos.Guardar())
                    {
                        _Transaccion.RollBack();
                        return mResult = _Puestos.MsgError;
                    }
                    // As with provisions, the returned id is the value Cols holds once Guardar has
                    // run.
                    mResult = _Puestos.Cols.id.ToString();
                }
                else
                {
                    _Transaccion.RollBack();
                    return mResult = "Conexión inválida";
                }
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return mResult;
            }
            catch (System.Exception ex)
            {
                _Transaccion.RollBack();
                WELVAVEX.Mensajes.Metodos.Save_Msg(this, ex.Message, "Puestos_Guardar ");
                return ex.Message;
            }
        }
        /// <summary>
        /// Updates a job position from the caller's record. Returns an empty string on success,
        /// otherwise error text.
        /// </summary>
        public string Puestos_Modificar(string pConexion, TRegPuestos pPuestos)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string mResult = "";
                if (ValidarConexion(pConexion))
                {
                    _Puestos = new WELVAVEX.Planillas.TPuestos(_Transaccion.Conexion);
                    _Puestos.Cols = pPuestos;
                    if (!_Puestos.Modificar())
                    {
                        _Transaccion.RollBack();
                        return mResult = _Puestos.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return mResult = "Conexión inválida";
                }
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return mResult;
            }
            catch (System.Exception ex)
            {
                _Transaccion.RollBack();
                WELVAVEX.Mensajes.Metodos.Save_Msg(this, ex.Message, "Puestos_Modificar ");
                return ex.Message;
            }
        }
        /// <summary>
        /// Deletes a job position by id inside a transaction. Along with the key, it passes the
        /// name of the user performing the deletion.
        /// </summary>
        public string Puestos_Eliminar(string pConexion, int pid, string pUsuario)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string mResult = "";
                if (ValidarConexion(pConexion))
                {
                    _Puestos = new WELVAVEX.Planillas.TPuestos(_Transaccion.Conexion);
                    _Puestos.Cols.id = pid;
                    // Usuario_Modifica is filled here, so the user name reaches Eliminar together
                    // with the id. No other column of the fresh record is set.
                    _Puestos.Cols.Usuario_Modifica = pUsuario;
                    if (!_Puestos.Eliminar())
                    {
                        _Transaccion.RollBack();
                        return mResult = _Puestos.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return mResult = "Conexión inválida";
                }
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return mResult;
            }
            catch (System.Exception ex)
            {
                _Transaccion.RollBack();
                WELVAVEX.Mensajes.Metodos.Save_Msg(this, ex.Message, "Puestos_Eliminar ");
                return ex.Message;
            }
        }
        #endregion

        #region Rango Reparto

        /// <summary>
        /// Reads one distribution range keyed by company, type and lower bound Desde. When ListKey
        /// returns false, the empty record is returned with MsgError left as a fresh record has it,
        /// so a not-found row cannot be told apart by MsgError here.
        /// </summary>
        public TRegRangoReparto RangoReparto_Consulta(string pConexion, int pEmpresa, string pTipo, decimal pDesde)
        {
            TRegRangoReparto mResult = new TRegRangoReparto();
            try
            {
                _RangoReparto = new WELVAVEX.Planillas.TRangoReparto(_Transaccion.Conexion);
                if (ValidarConexion(pConexion))
                {
                    _RangoReparto = new WELVAVEX.Planillas.TRangoReparto(_Transaccion.Conexion);
                    // The key combines three fields. For example, company 1, type "A" and Desde
                    // 1000.00 loads only the row that has all three values.
                    _RangoReparto.Cols.Empresa =pEmpresa;
                    _RangoReparto.Cols.Tipo =pTipo;
                    _RangoReparto.Cols.Desde =pDesde;
                    if (_RangoReparto.ListKey())
                    {
                        mResult = _RangoReparto.Cols;
                    }
                }
                else
                {
                    mResult = new TRegRangoReparto { MsgError = "Conexión inválida" };
                }
                _Transaccion.Conexion.Close();
                return mResult;
            }
            catch (System.Exception ex)
            {
                mResult = new TRegRangoReparto { MsgError = ex.Message };
                WELVAVEX.Mensajes.Metodos.Save_Msg(this, ex.Message, "RangoReparto_Consulta ");
                return mResult;
            }
        }
        /// <summary>
        /// Lists distribution ranges for the filter. On failure it returns a one-element list with
        /// MsgError set.
        /// </summary>
        public List<TRegRangoReparto> RangoReparto_Listar(string pConexion, ParamFilter pParam)
        {
            List<TRegRangoReparto> mResult = new List<TRegRangoReparto>();
            try
            {
                if (ValidarConexion(pConexion))
                {
                    _RangoReparto = new WELVAVEX.Planillas.TRangoReparto(_Transaccion.Conexion);
                    if (_RangoReparto.Listar(pParam))
                    {
                        mResult = _RangoReparto.ColsList;
                    }
                    else
                    {
                        TRegRangoReparto vRec = new TRegRangoReparto();
                        vRec.MsgError = _RangoReparto.MsgError;
                        mResult.Add(vRec);
                    }
                }
                else
                {
                    TRegRangoReparto vRec = new TRegRangoReparto();
                    vRec.MsgError = "Conexión inválida";
                    mResult.Add(vRec);
                }
                _Transaccion.Conexion.Close();
                return mResult;
            }
            catch (System.Exception ex)
            {
                _Transaccion.RollBack();
                TRegRangoReparto vRec = new TRegRangoReparto();
                vRec.MsgError = ex.Message;
                mResult.Add(vRec);
                WELVAVEX.Mensajes.Metodos.Save_Msg(this, ex.Message, "RangoReparto_Listar ");
                return mResult;
            }
        }
        /// <summary>
        /// Creates a distribution range. On success it returns the Consecutivo read from Cols, not
        /// the Desde key used for lookup and deletion.
        /// </summary>
        public string RangoReparto_Guardar(string pConexion, TRegRangoReparto pRangoReparto)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string mResult = "";
                if (ValidarConexion(pConexion))
                {
                    _RangoReparto = new WELVAVEX.Planillas.TRangoReparto(_Transaccion.Conexion);
                    _RangoReparto.Cols = pRangoReparto;
                    if (!_RangoReparto.Guardar())
                    {
                        _Transaccion.RollBack();
                        return mResult = _RangoReparto.MsgError;
                    }
                    // Consecutivo is read back after Guardar succeeds, so the caller gets the
                    // value the saved record holds.
                    mResult = _RangoReparto.Cols.Consecutivo.ToString();
                }
                else
                {
                    _Transaccion.RollBack();
                    return mResult = "Conexión inválida";
                }
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return mResult;
            }
            catch (System.Exception ex)
            {
                _Transaccion.RollBack();
                WELVAVEX.Mensajes.Metodos.Save_Msg(this, ex.Message, "RangoReparto_Guardar ");
                return ex.Message;
            }
        }
        /// <summary>
        /// Updates a distribution range from the caller's record. Returns an empty string on
        /// success, otherwise error text.
        /// </summary>
        public string RangoReparto_Modificar(string pConexion, TRegRangoReparto pRangoReparto)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string mResult = "";
                if (ValidarConexion(pConexion))
                {
                    _RangoReparto = new WELVAVEX.Planillas.TRangoReparto(_Transaccion.Conexion);
                    _RangoReparto.Cols = pRangoReparto;
                    if (!_RangoReparto.Modificar())
                    {
                        _Transaccion.RollBack();
                        return mResult = _RangoReparto.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return mResult = "Conexión inválida";
                }
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return mResult;
            }
            catch (System.Exception ex)
            {
                _Transaccion.RollBack();
                WELVAVEX.Mensajes.Metodos.Save_Msg(this, ex.Message, "RangoReparto_Modificar ");
                return ex.Message;
            }
        }
        /// <summary>
        /// Deletes a distribution range identified by company, type and Desde, the same three-part
        /// key that the lookup method uses.
        /// </summary>
        public string RangoReparto_Eliminar(string pConexion, int pEmpresa, string pTipo, decimal pDesde)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string mResult = "";
                if (ValidarConexion(pConexion))
                {
                    _RangoReparto = new WELVAVEX.Planillas.TRangoReparto(_Transaccion.Conexion);
                    _RangoReparto.Cols.Empresa =pEmpresa;
                    _RangoReparto.Cols.Tipo =pTipo;
                    _RangoReparto.Cols.Desde =pDesde;
                    if (!_RangoReparto.Eliminar())
                    {
                        _Transaccion.RollBack();
                        return mResult = _RangoReparto.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return mResult = "Conexión inválida";
                }
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return mResult;
            }
            catch (System.Exception ex)
            {
                _Transaccion.RollBack();
                WELVAVEX.Mensajes.Metodos.Save_Msg(this, ex.Message, "RangoReparto_Eliminar ");
                return ex.Message;
            }
        }
        /// <summary>
        /// Upserts a list of distribution ranges in one transaction. Each record is looked up by
        /// company, type and Desde, then modified if it is found or saved if it is not. The first
        /// failure rolls back the whole batch and returns that record's error. An empty list
        /// commits nothing and returns an empty string.
        /// </summary>
        public string RangosReparto_GuardarLista(string pConexion, List<TRegRangoReparto> pListRangosReparto)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string mResult = "";
                if (ValidarConexion(pConexion))
                {
                    foreach (TRegRangoReparto vRec in pListRangosReparto)
                    {
                        // A new table object is built for every record, so Cols state from the
                        // previous iteration never carries over into the next key probe.
                        _RangoReparto = new WELVAVEX.Planillas.TRangoReparto(_Transaccion.Conexion);
                        _RangoReparto.Cols.Empresa = vRec.Empresa;
                        _RangoReparto.Cols.Tipo = vRec.Tipo;
                        _RangoReparto.Cols.Desde = vRec.Desde;
                        // ListKey is used only as an existence test. Whatever it loaded into Cols
                        // is replaced with the caller's record right after, so the stored values
                        // come only from the input.
                        if (_RangoReparto.ListKey())
                        {
                            _RangoReparto.Cols = vRec;
                            if (!_RangoReparto.Modificar())
                            {
                                _Transaccion.RollBack();
                                return mResult = _RangoReparto.MsgError;
                            }
                        }
                        else
                        {
                            _RangoReparto.Cols = vRec;
                            // Records whose key is not found are inserted. Two input records with
                            // the same key in one list therefore lead to one insert followed by
                            // one update, provided ListKey sees the first insert within the
                            // transaction.
                            if (!_RangoReparto.Guardar())
                            {
                                _Transaccion.RollBack();
                                return mResult = _RangoReparto.MsgError;
                            }
                        }
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return mResult = "Conexión inválida";
                }
                // The commit runs only after every record has been written, so callers see all of
                // the list applied or, on any failure, none of it rolled forward.
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return mResult;
            }
            catch (System.Exception ex)
            {
                _Transaccion.RollBack();
                WELVAVEX.Mensajes.Metodos.Save_Msg(this, ex.Message, "RangosRenta_GuardarLista ");
                return ex.Message;
            }
        }
        #endregion

        #region Rangos Renta

        /// <summary>
        /// Reads one income range by its lower bound Desde. Because ListKey keys on Consecutivo,
        /// the Desde value is first turned into a Consecutivo by searching the full list.
        /// </summary>
        public TRegRangosRenta RangosRenta_Consulta(string pConexion,decimal pDesde)
        {
            TRegRangosRenta mResult = new TRegRangosRenta();
            try
            {
                _RangosRenta = new WELVAVEX.Planillas.TRangosRenta(_Transaccion.Conexion);
                if (ValidarConexion(pConexion))
                {
                    _RangosRenta = new WELVAVEX.Planillas.TRangosRenta(_Transaccion.Conexion);
                    // Listar(null) loads every income range, and Find returns the first row whose
                    // Desde equals pDesde exactly. For example, with rows (Desde 0, Consecutivo 1)
                    // and (Desde 500, Consecutivo 2), a pDesde of 500 gives Consecutivo 2. With no
                    // match, the Consecutivo of a fresh record is used. If Listar fails,
                    // Consecutivo keeps its initial value.
                    if (_RangosRenta.Listar(null)) _RangosRenta.Cols.Consecutivo = (_RangosRenta.ColsList.Find(r => r.Desde == pDesde) ?? new TRegRangosRenta()).Consecutivo;
                    // ListKey then loads the row by that Consecutivo. A Desde that matches no row
                    // is looked up with the fresh record's Consecutivo.
                    if (_RangosRenta.ListKey())
                    {
                        mResult = _RangosRenta.Cols;
                    }
                    else
                    {
                        mResult.MsgError = _RangosRenta.MsgError;
                    }
                }
                else
                {
                    mResult = new TRegRangosRenta { MsgError = "Conexión inválida" };
                }
                _Transaccion.Conexion.Close();
                return mResult;
            }
            catch (System.Exception ex)
            {
                mResult = new TRegRangosRenta { MsgError = ex.Message };
                WELVAVEX.Mensajes.Metodos.Save_Msg(this, ex.Message, "RangosRenta_Consulta ");
                return mResult;
            }
        }
        /// <summary>
        /// Lists income ranges for the filter. On failure it returns a one-element list carrying
        /// MsgError.
        /// </summary>
        public List<TRegRangosRenta> RangosRenta_Listar(string pConexion, ParamFilter pParam)
        {
            List<TRegRangosRenta> mResult = new List<TRegRangosRenta>();
            try
            {
                if (ValidarConexion(pConexion))
                {
                    _RangosRenta = new WELVAVEX.Planillas.TRangosRenta(_Transaccion.Conexion);
                    if (_RangosRenta.Listar(pParam))
                    {
                        mResult = _RangosRenta.ColsList;
                    }
                    else
                    {
                        TRegRangosRenta vRec = new TRegRangosRenta();
                        vRec.MsgError = _RangosRenta.MsgError;
                        mResult.Add(vRec);
                    }
                }
                else
                {
                    TRegRangosRenta vRec = new TRegRangosRenta();
                    vRec.MsgError = "Conexión inválida";
                    mResult.Add(vRec);
                }
                _Transaccion.Conexion.Close();
                return mResult;
            }
            catch (System.Exception ex)
            {
                _Transaccion.RollBack();
                TRegRangosRenta vRec = new TRegRangosRenta();
                vRec.MsgError = ex.Message;
                mResult.Add(vRec);
                WELVAVEX.Mensajes.Metodos.Save_Msg(this, ex.Message, "RangosRenta_Listar ");
                return mResult;
            }
        }
        /// <summary>
        /// Creates an income range and returns its Desde as text, instead of its Consecutivo, after
        /// the commit.
        /// </summary>
        public string RangosRenta_Guardar(string pConexion, TRegRangosRenta pRangosRenta)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string mResult = "";
                if (ValidarConexion(pConexion))
                {
                    _RangosRenta = new WELVAVEX.Planillas.TRangosRenta(_Transaccion.Conexion);
                    _RangosRenta.Cols = pRangosRenta;
                    if (!_RangosRenta.Guardar())
                    {
                        _Transaccion.RollBack();
                        return mResult = _RangosRenta.MsgError;
                    }
                    // Desde is formatted with decimal.ToString under the current culture, so the
                    // decimal separator in the returned text depends on that culture.
                    mResult = _RangosRenta.Cols.Desde.ToString();
                }
                else
                {
                    _Transaccion.RollBack();
                    return mResult = "Conexión inválida";
                }
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return mResult;
            }
            catch (System.Exception ex)
            {
                _Transaccion.RollBack();
                WELVAVEX.Mensajes.Metodos.Save_Msg(this, ex.Message, "RangosRenta_Guardar ");
                return ex.Message;
            }
        }
        /// <summary>
        /// Upserts a list of income ranges in one transaction, matching each record by Consecutivo
        /// instead of Desde. An existing row is modified and a missing one is saved. The first
        /// failure rolls back everything and returns its error, and an empty list commits nothing
        /// and returns an empty string.
        /// </summary>
        public string RangosRenta_GuardarLista(string pConexion, List<TRegRangosRenta> pListRangosRenta)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string mResult = "";
                if (ValidarConexion(pConexion))
                {
                    foreach(TRegRangosRenta vRec in pListRangosRenta)
                    {
                        _RangosRenta = new WELVAVEX.Planillas.TRangosRenta(_Transaccion.Conexion);
                        // Only Consecutivo is set before ListKey, so a record whose Consecutivo
                        // matches no row is inserted even if another row already has the same
                        // Desde.
                        _RangosRenta.Cols.Consecutivo = vRec.Consecutivo;
                        if (_RangosRenta.ListKey())
                        {
                            // The caller's record replaces the loaded Cols before Modificar, so
                            // every column is written from the input.
                            _RangosRenta.Cols = vRec;
                            if (!_RangosRenta.Modificar())
                            {
                                _Transaccion.RollBack();
                                return mResult = _RangosRenta.MsgError;
                            }
                        }
                        else
                        {
                            _RangosRenta.Cols = vRec;
                            if (!_RangosRenta.Guardar())
                            {
                                _Transaccion.RollBack();
                                return mResult = _RangosRenta.MsgError;
                            }
                        }
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return mResult = "Conexión inválida";
                }
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return mResult;
            }
            catch (System.Exception ex)
            {
                _Transaccion.RollBack();
                WELVAVEX.Mensajes.Metodos.Save_Msg(this, ex.Message, "RangosRenta_GuardarLista ");
                return ex.Message;
            }
        }
        /// <summary>
        /// Updates an income range from the caller's record. Returns an empty string on success,
        /// otherwise error text.
        /// </summary>
        public string RangosRenta_Modificar(string pConexion, TRegRangosRenta pRangosRenta)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string mResult = "";
                if (ValidarConexion(pConexion))
                {
                    _RangosRenta = new WELVAVEX.Planillas.TRangosRenta(_Transaccion.Conexion);
                    _RangosRenta.Cols = pRangosRenta;
                    if (!_RangosRenta.Modificar())
                    {
                        _Transaccion.RollBack();
                        return mResult = _RangosRenta.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return mResult = "Conexión inválida";
                }
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return mResult;
            }
            catch (System.Exception ex)
            {
                _Transaccion.RollBack();
                WELVAVEX.Mensajes.Metodos.Save_Msg(this, ex.Message, "RangosRenta_Modificar ");
                return ex.Message;
            }
        }
        /// <summary>
        /// Deletes an income range selected by Desde alone, while the lookup and the list upsert
        /// identify rows by Consecutivo.
        /// </summary>
        public string RangosRenta_Eliminar(string pConexion,decimal pDesde)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string mResult = "";
                if (ValidarConexion(pConexion))
                {
                    _RangosRenta = new WELVAVEX.Planillas.TRangosRenta(_Transaccion.Conexion);
                    // Desde is the only column set on the fresh record, so it is the only value
                    // Eliminar receives to identify the row.
                    _RangosRenta.Cols.Desde =pDesde;
                    if (!_RangosRenta.Eliminar())
                    {
                        _Transaccion.RollBack();
                        return mResult = _RangosRenta.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return mResult = "Conexión inválida";
                }
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return mResult;
            }
            catch (System.Exception ex)
            {
                _Transaccion.RollBack();
                WELVAVEX.Mensajes.Metodos.Save_Msg(this, ex.Message, "RangosRenta_Eliminar ");
                return ex.Message;
            }
        }
        #endregion

        #region Rangos Embargo

        /// <summary>
        /// Reads one garnishment range, loading it with ListKey after setting only Desde. On
        /// failure it returns an empty record with MsgError set, and exceptions are logged and
        /// returned the same way.
        /// </summary>
        public TRegRangosEmbargo RangosEmbargo_Consulta(string pConexion,decimal pDesde)
        {
            TRegRangosEmbargo mResult = new TRegRangosEmbargo();
            try
            {
                _RangosEmbargo = new WELVAVEX.Planillas.TRangosEmbargo(_Transaccion.Conexion);
                if (ValidarConexion(pConexion))
                {
                    _RangosEmbargo = new WELVAVEX.Planillas.TRangosEmbargo(_Transaccion.Conexion);
                    // Unlike the income ranges, this table is looked up directly by Desde, with no
                    // prior search for a Consecutivo.
                    _RangosEmbargo.Cols.Desde =pDesde;
                    if (_RangosEmbargo.ListKey())
                    {
                        mResult = _RangosEmbargo.Cols;
                    }
                    else
                    {
                        mResult.MsgError = _RangosEmbargo.MsgError;
                    }
                }
                else
                {
                    mResult = new TRegRangosEmbargo { MsgError = "Conexión inválida" };
                }
                _Transaccion.Conexion.Close();
                return mResult;
            }
            catch (System.Exception ex)
            {
                mResult = new TRegRangosEmbargo { MsgError = ex.Message };
                WELVAVEX.Mensajes.Metodos.Save_Msg(this, ex.Message, "RangosEmbargo_Consulta ");
                return mResult;
            }
        }
        #endregion
    }
}
