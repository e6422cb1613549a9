/*
 * Exposes create, read, update and delete operations for general parameters, planilla parameters,
 * Polizas and employee provisions, plus a period lookup. Each operation goes through a data object
 * built on the connection held by the shared _Transaccion. Every write method begins a
 * transaction, checks pConexion with ValidarConexion, puts the caller's record or key into the
 * data object's Cols and runs one operation. It commits and closes the connection on success and
 * rolls back on failure. Read methods open no transaction and report problems in-band, as a record
 * or a one-element list whose MsgError is set. Except in Consulta_Periodos, exceptions are caught,
 * logged through Metodos.Save_Msg with the method name, and returned as text or as MsgError.
 */
using System;
using System.Collections.Generic;
using WELVAVEX.AccesoDatos;
using WELVAVEX.AccesoTablas;
using WELVAVEX.Mensajes;
using WELVAVEX.Seguridad;
using WELVAVEX.Generales;
using WELVAVEX.Contabilidad;
using WELVAVEX.Reportes;
using WELVAVEX.Planillas;


namespace WELVAVEX.ControlBusiness
{
    public partial class TPlanilla : TControlBusiness
    {
        //**************************************************
        //Parámetros Generales
        //**************************************************
        public List<TRegParametrosGenerales> ParametrosGenerales_Listar(string pConexion, ParamFilter pParam)
        {
            // Returns the rows matching pParam, or a list holding a single record whose MsgError
            // explains the failure. Callers tell the two apart by checking MsgError, since a
            // successful query can also yield one row or none.
            List<TRegParametrosGenerales> Lista = new List<TRegParametrosGenerales>();
            try
            {
                // Listing only reads, so no BeginTransaction precedes the connection check.
                if (ValidarConexion(pConexion))
                {
                    // A fresh data object on the shared connection replaces any left from an
                    // earlier call, so its ColsList and MsgError reflect only this query.
                    _ParametrosGenerales = new TParametrosGenerales(_Transaccion.Conexion);

                    if (_ParametrosGenerales.Listar(pParam))
                    {
                        // Lista is replaced by ColsList, so the empty list created above is
                        // dropped on success.
                        Lista = _ParametrosGenerales.ColsList;
                    }
                    else
                    {
                        // Failure is reported in-band: one otherwise blank record carries the data
                        // layer's MsgError.
                        TRegParametrosGenerales oReg = new TRegParametrosGenerales();
                        oReg.MsgError = _ParametrosGenerales.MsgError;

                        Lista.Add(oReg);
                    }
                }
                else
                {
                    TRegParametrosGenerales oReg = new TRegParametrosGenerales();
                    oReg.MsgError = "Conexión inválida";

                    Lista.Add(oReg);
                }

                // Reached by both the valid and the invalid-connection branch, so the connection
                // is closed before either result is returned.
                _Transaccion.Conexion.Close();

                return Lista;
            }
            catch (Exception ex)
            {
                // Any exception becomes a single MsgError record and is logged, so the caller
                // still receives a list instead of an exception.
                _Transaccion.RollBack();
                TRegParametrosGenerales oReg = new TRegParametrosGenerales();
                oReg.MsgError = ex.Message;

                Lista.Add(oReg);

                Metodos.Save_Msg(this, ex.Message, "ParametrosGenerales_Listar ");
                return Lista;
            }
        }

        /// <summary>
        /// Inserts pParametrosGenerales in its own transaction and returns the ID found in Cols
        /// after Guardar, e.g. "7" if Guardar leaves ID 7. On failure it returns the data layer's
        /// MsgError, "Conexión inválida" or the exception text instead.
        /// </summary>
        public string ParametrosGenerales_Guardar(string pConexion, TRegParametrosGenerales pParametrosGenerales)
        {
            try
            {
                // The transaction opens before ValidarConexion, so even the invalid-connection
                // branch has to roll back to end it.
                _Transaccion.BeginTransaction();
                string Resultado = "";
                if (ValidarConexion(pConexion))
                {
                    _ParametrosGenerales = new TParametrosGenerales(_Transaccion.Conexion);
                    _ParametrosGenerales.Cols = pParametrosGenerales;

                    if (!_ParametrosGenerales.Guardar())
                    {
                        // RollBack must come before the early return; returning without it would
                        // leave the transaction begun above still open.
                        _Transaccion.RollBack();
                        return Resultado = _ParametrosGenerales.MsgError;
                    }
                    else
                    {
                        // ID is read after Guardar so that it reflects whatever value the save
                        // left in Cols.
                        Resultado = _ParametrosGenerales.Cols.ID.ToString();
                    }

                }
                else
                {
                    _Transaccion.RollBack();
                    return Resultado = "Conexión inválida";
                }

                // Commit is reached only when the connection was valid and Guardar succeeded;
                // every failing branch has already rolled back and returned.
                _Transaccion.Commit();
                // Closing comes after Commit so the commit runs while the connection is still
                // open.
                _Transaccion.Conexion.Close();
                return Resultado;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                Metodos.Save_Msg(this, ex.Message, "ParametrosGenerales_Guardar ");
                return ex.Message;
            }
        }

        //guardar o actualizar segun exista o no.
        public string ParametrosGenerales_GuardarActualizar(string pConexion, TRegParametrosGenerales pParametrosGral)
        {
            // Upserts one general-parameters record: ListKey serves as an existence probe on the
            // key held in Cols, choosing Modificar when it returns true and Guardar otherwise.
            // Success returns an empty string, not an ID, so callers treat "" as success and any
            // other text as an error message.
            try
            {
                _Transaccion.BeginTransaction();
                string Resultado = "";
                if (ValidarConexion(pConexion))
                {
                    _ParametrosGenerales = new TParametrosGenerales(_Transaccion.Conexion);
                    // Cols must hold the caller's key before ListKey so the probe looks up that
                    // record.
                    _ParametrosGenerales.Cols = pParametrosGral; 

                    // Reusing the caller's record as the probe key means the later update or
                    // insert targets the row the caller identified.
                    if (_ParametrosGenerales.ListKey())
                    {
                        // Cols is assigned again after the probe so that the values written are
                        // the caller's, whatever ListKey loaded into Cols when it found the row.
                        _ParametrosGenerales.Cols = pParametrosGral;
                        if (!_ParametrosGenerales.Modificar())
                        {
                            _Transaccion.RollBack();
                            return Resultado = _ParametrosGenerales.MsgError;
                        }
                    }
                    else
                    {
                        // ListKey returned false, which this code treats as an absent row and
                        // answers with an insert; a lookup that failed for another reason also
                        // lands here.
                        _ParametrosGenerales.Cols = pParametrosGral;
                        if (!_ParametrosGenerales.Guardar())
                        {
                            _Transaccion.RollBack();
                            return Resultado = _ParametrosGenerales.MsgError;
                        }
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return Resultado = "Conexión inválida";
                }

                _Transaccion.Commit();
                _Transaccion.Conexion.Close();

                return Resultado;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                Metodos.Save_Msg(this, ex.Message, "ParametrosGenerales_GuardarActualizar ");
                return ex.Message;
            }
        }

        /// <summary>
        /// Updates the record identified by the key in pParametrosGenerales and returns "" on
        /// success or the error text otherwise. Unlike ParametrosGenerales_Guardar, it returns no
        /// ID.
        /// </summary>
        public string ParametrosGenerales_Modificar(string pConexion, TRegParametrosGenerales pParametrosGenerales)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string Resultado = "";
                if (ValidarConexion(pConexion))
                {
                    _ParametrosGenerales = new TParametrosGenerales(_Transaccion.Conexion);
                    _ParametrosGenerales.Cols = pParametrosGenerales;

                    if (!_ParametrosGenerales.Modificar())
                    {
                        _Transaccion.RollBack();
                        return Resultado = _ParametrosGenerales.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return Resultado = "Conexión inválida";
                }

                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return Resultado;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                Metodos.Save_Msg(this, ex.Message, "ParametrosGenerales_Modificar ");
                return ex.Message;
            }
        }

        /// <summary>
        /// Deletes by ID alone and returns "" on success. Only Cols.ID is set on the new data
        /// object, so its constructor must already have created Cols; otherwise the assignment
        /// throws and the exception text is returned.
        /// </summary>
        public string ParametrosGenerales_Eliminar(string pConexion, int pID)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string Resultado = "";
                if (ValidarConexion(pConexion))
                {
                    _ParametrosGenerales = new TParametrosGenerales(_Transaccion.Conexion);
                    _ParametrosGenerales.Cols.ID = pID;

                    if (!_ParametrosGenerales.Eliminar())
                    {
                        _Transaccion.RollBack();
                        return Resultado = _ParametrosGenerales.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return Resultado = "Conexión inválida";
                }

                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return Resultado;

            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                Metodos.Save_Msg(this, ex.Message, "ParametrosGenerales_Eliminar ");
                return ex.Message;
            }
        }

        //**************************************************
        //Parámetros PLANILLA
        //**************************************************
        public TRegParametrosPlanilla ParametrosPlanilla_Consulta(string pConexion, int pEmpresa)
        {
            // Looks up one planilla-parameters record by company. On success it returns the data
            // object's Cols; otherwise it returns a blank record whose MsgError holds the lookup
            // error or "Conexión inválida".
            TRegParametrosPlanilla Resultado = new TRegParametrosPlanilla();

            try
            {
                _ParametrosPlanilla = new TParametrosPlanilla(_Transaccion.Conexion);
                if (ValidarConexion(pConexion))
                {
                    // Only this second instance, created after validation, receives the key and is
                    // queried; the one built above is replaced.
                    _ParametrosPlanilla = new TParametrosPlanilla(_Transaccion.Conexion);
                    // Empresa is the only key field set before ListKey, so the lookup is by
                    // company alone.
                    _ParametrosPlanilla.Cols.Empresa = pEmpresa;

                    if (_ParametrosPlanilla.ListKey())
                    {
                        Resultado = _ParametrosPlanilla.Cols;
                    }
                    else
                    {
                        // ListKey returning false covers both a missing row for this company and a
                        // failed query; either way MsgError is copied from the data object.
                        Resultado.MsgError = _ParametrosPlanilla.MsgError;
                    }
                }
                else
                {
                    TRegParametrosPlanilla oReg = new TRegParametrosPlanilla();
                    oReg.MsgError = "Conexión inválida";

                    Resultado = oReg;
                }

                _Transaccion.Conexion.Close();
                return Resultado;
            }
            catch (Exception ex)
            {
                // This catch has no RollBack because no transaction was begun; the exception
                // becomes the record's MsgError.
                TRegParametrosPlanilla oReg = new TRegParametrosPlanilla();
                oReg.MsgError = ex.Message;

                Resultado = oReg;

                Metodos.Save_Msg(this, ex.Message, "ParametrosPlanilla_Consulta ");
                return Resultado;
            }
        }


        /// <summary>
        /// Same in-band contract as ParametrosGenerales_Listar: the matching rows, or one record
        /// carrying MsgError.
        /// </summary>
        public List<TRegParametrosPlanilla> ParametrosPlanilla_Listar(string pConexion, ParamFilter pParam)
        {
            List<TRegParametrosPlanilla> Lista = new List<TRegParametrosPlanilla>();
            try
            {
                if (ValidarConexion(pConexion))
                {
                    _ParametrosPlanilla = new TParametrosPlanilla(_Transaccion.Conexion);

                    if (_ParametrosPlanilla.Listar(pParam))
                    {
                        Lista = _ParametrosPlanilla.ColsList;
                    }
                    else
                    {
                        TRegParametrosPlanilla oReg = new TRegParametrosPlanilla();
                        oReg.MsgError = _ParametrosPlanilla.MsgError;

                        Lista.Add(oReg);
                    }
                }
                else
                {
                    TRegParametrosPlanilla oReg = new TRegParametrosPlanilla();
                    oReg.MsgError = "Conexión inválida";

                    Lista.Add(oReg);
                }

                _Transaccion.Conexion.Close();

                return Lista;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                TRegParametrosPlanilla oReg = new TRegParametrosPlanilla();
                oReg.MsgError = ex.Message;

                Lista.Add(oReg);

                Metodos.Save_Msg(this, ex.Message, "ParametrosPlanilla_Listar ");
                return Lista;
            }
        }

        /// <summary>
        /// Returns the company number from Cols after a successful insert, e.g. "3" when Empresa is
        /// 3. This matches the Empresa key used by ParametrosPlanilla_Consulta and
        /// ParametrosPlanilla_Eliminar.
        /// </summary>
        public string ParametrosPlanilla_Guardar(string pConexion, TRegParametrosPlanilla pParametrosPlanilla)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string Resultado = "";
                if (ValidarConexion(pConexion))
                {
                    _ParametrosPlanilla = new TParametrosPlanilla(_Transaccion.Conexion);
                    _ParametrosPlanilla.Cols = pParametrosPlanilla;

                    if (!_ParametrosPlanilla.Guardar())
                    {
                        _Transaccion.RollBack();
                        return Resultado = _ParametrosPlanilla.MsgError;
                    }
                    else
                    {
                        Resultado = _ParametrosPlanilla.Cols.Empresa.ToString();
                    }

                }
                else
                {
                    _Transaccion.RollBack();
                    return Resultado = "Conexión inválida";
                }

                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return Resultado;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                Metodos.Save_Msg(this, ex.Message, "ParametrosPlanilla_Guardar ");
                return ex.Message;
            }
        }

        //guardar o actualizar parámetros de planilla y genearles en una misma transaccion.
        public string ParametrosPlanillaGral_Guardar(string pConexion, TRegParametrosPlanilla pParametrosPlanilla, TRegParametrosGenerales pParametrosGral)
        {
            // Upserts planilla parameters first and general parameters second, between one
            // BeginTransaction and one Commit. A failure in either step rolls back before anything
            // is committed, and the method returns that step's MsgError. Success returns "".
            try
            {
                _Transaccion.BeginTransaction();
                string Resultado = "";
                if (ValidarConexion(pConexion))
                {
                    // Both data objects share the transaction's connection, and each gets the
                    // caller's record in Cols before its ListKey probe.
                    _ParametrosPlanilla = new TParametrosPlanilla(_Transaccion.Conexion);
                    _ParametrosPlanilla.Cols = pParametrosPlanilla;

                    _ParametrosGenerales = new TParametrosGenerales(_Transaccion.Conexion);
                    _ParametrosGenerales.Cols = pParametrosGral;

                    //Guardar/Acutalizar Parámetros Planilla.
                    if (_ParametrosPlanilla.ListKey())
                    {
                        // Assigned again after ListKey so that the caller's values, not those the
                        // probe may have loaded, are written.
                        _ParametrosPlanilla.Cols = pParametrosPlanilla;
                        if (!_ParametrosPlanilla.Modificar())
                        {
                            _Transaccion.RollBack();
                            return Resultado = _ParametrosPlanilla.MsgError;
                        }
                    }
                    else
                    {
                        _ParametrosPlanilla.Cols = pParametrosPlanilla;
                        if (!_ParametrosPlanilla.Guardar())
                        {
                            _Transaccion.RollBack();
                            return Resultado = _ParametrosPlanilla.MsgError;
                        }
                    }

                    //Guardar/Actualizar Parámetros Generales.
                    if (_ParametrosGenerales.ListKey())
                    {
                        // This step runs only after the planilla step succeeded; its failure still
                        // goes through RollBack with nothing committed yet.
                        _ParametrosGenerales.Cols = pParametrosGral;
                        if (!_ParametrosGenerales.Modificar())
                        {
                            _Transaccion.RollBack();
                            return Resultado = _ParametrosGenerales.MsgError;
                        }
                    }
                    else
                    {
                        _ParametrosGenerales.Cols = pParametrosGral;
                        if (!_ParametrosGenerales.Guardar())
                        {
                            _Transaccion.RollBack();
                            return Resultado = _ParametrosGenerales.MsgError;
                        }
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return Resultado = "Conexión inválida";
                }

                // The single Commit covers both upserts and is reached only when both succeeded.
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return Resultado;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                Metodos.Save_Msg(this, ex.Message, "ParametrosPlanillaGral_Guardar ");
                return ex.Message;
            }
        }

        /// <summary>
        /// Updates the planilla-parameters record keyed by Cols.Empresa and returns "" on success
        /// or the error text.
        /// </summary>
        public string ParametrosPlanilla_Modificar(string pConexion, TRegParametrosPlanilla pParametrosPlanilla)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string Resultado = "";
                if (ValidarConexion(pConexion))
                {
                    _ParametrosPlanilla = new TParametrosPlanilla(_Transaccion.Conexion);
                    _ParametrosPlanilla.Cols = pParametrosPlanilla;

                    if (!_ParametrosPlanilla.Modificar())
                    {
                        _Transaccion.RollBack();
                        return Resultado = _ParametrosPlanilla.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return Resultado = "Conexión inválida";
                }

                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return Resultado;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                Metodos.Save_Msg(this, ex.Message, "ParametrosPlanilla_Modificar ");
                return ex.Message;
            }
        }

        /// <summary>
        /// Same transaction and return contract as ParametrosPlanilla_Modificar, but it calls
        /// Modificar_RebajoDias on the data object instead of Modificar. Which columns that call
        /// writes is decided in TParametrosPlanilla.
        /// </summary>
        public string ParametrosPlanilla_Modificar_RebajoDias(string pConexion, TRegParametrosPlanilla pParametrosPlanilla)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string Resultado = "";
                if (ValidarConexion(pConexion))
                {
                    _ParametrosPlanilla = new TParametrosPlanilla(_Transaccion.Conexion);
                    _ParametrosPlanilla.Cols = pParametrosPlanilla;

                    if (!_ParametrosPlanilla.Modificar_RebajoDias())
                    {
                        _Transaccion.RollBack();
                        return Resultado = _ParametrosPlanilla.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return Resultado = "Conexión inválida";
                }

                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return Resultado;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                Metodos.Save_Msg(this, ex.Message, "ParametrosPlanilla_Modificar_RebajoDias ");
                return ex.Message;
            }
        }

        /// <summary>
        /// Deletes by company alone. Cols must already exist on the new data object for the Empresa
        /// assignment to succeed.
        /// </summary>
        public string ParametrosPlanilla_Eliminar(string pConexion, int pEmpresa)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string Resultado = "";
                if (ValidarConexion(pConexion))
                {
                    _ParametrosPlanilla = new TParametrosPlanilla(_Transaccion.Conexion);
                    _ParametrosPlanilla.Cols.Empresa = pEmpresa;

                    if (!_ParametrosPlanilla.Eliminar())
                    {
                        _Transaccion.RollBack();
                        return Resultado = _ParametrosPlanilla.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return Resultado = "Conexión inválida";
                }

                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return Resultado;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                Metodos.Save_Msg(this, ex.Message, "ParametrosPlanilla_Eliminar ");
                return ex.Message;
            }
        }

        /// <summary>
        /// Chooses the period query by ptipoColilla and returns TTipoPlanilla's ListaNumNominas.
        /// For example, ptipoColilla 2 calls DemePeriodos(pEmpresa, pTipoPlanilla), and 4 calls
        /// DemeFechasAdelantoCesantia. Any other value, such as 3 or 0, falls through to
        /// DemePeriodoAguinaldo, the only query that uses pEmpleado.
        /// </summary>
        public List<TRegTipoPlanilla> Consulta_Periodos(string pConexion, int pEmpresa, int pTipoPlanilla, int pEmpleado, int ptipoColilla)
        {
            // An invalid connection returns null rather than an empty list, so callers must check
            // for null as well as for an empty result.
            if (ValidarConexion(pConexion))
            {
                // Stays empty when the chosen query returns false, so a failed lookup and a result
                // with no periods look the same to the caller.
                List<TRegTipoPlanilla> Lista = new List<TRegTipoPlanilla>();

                // There is no try/catch here, so exceptions from the queries reach the caller
                // instead of being logged.
                TTipoPlanilla TipoPlanilla = new TTipoPlanilla(_Transaccion.Conexion);

                if ((ptipoColilla == 1 || ptipoColilla == 2))
                {
                    if (TipoPlanilla.DemePeriodos(pEmpresa, pTipoPlanilla))
                    {
                        Lista = TipoPlanilla.ListaNumNominas;
                    }
                }
                else if (ptipoColilla == 4)
                {
                    if (TipoPlanilla.DemeFechasAdelantoCesantia(pEmpresa, pTipoPlanilla))
                    {
                        Lista = TipoPlanilla.ListaNumNominas;
                    }
                }
                else if (TipoPlanilla.DemePeriodoAguinaldo(pEmpresa, pTipoPlanilla, pEmpleado))
                {
                    Lista = TipoPlanilla.ListaNumNominas;
                }

                return Lista;
            }
            else
                return null;
        }

        //****************************************************************************************
        // PL_Polizas
        public TRegPolizas PL_Polizas_Consulta(string pConexion, int pEmpresa, int pId)
        {
            // Looks up one Polizas record by the composite key Empresa plus id. It returns Cols on
            // success, or a blank record carrying MsgError.
            TRegPolizas Resultado = new TRegPolizas();
            try
            {
                // Built before the connection check and used inside the valid branch; Cols must
                // exist after construction for the key assignments below.
                _Polizas = new TPolizas(_Transaccion.Conexion);
                if (ValidarConexion(pConexion))
                {
                    _Polizas.Cols.Empresa = pEmpresa;
                    _Polizas.Cols.id = pId;

                    if (_Polizas.ListKey()) { Resultado = _Polizas.Cols; }
                    else { Resultado.MsgError = _Polizas.MsgError; }
                }
                else
                {
                    TRegPolizas oReg = new TRegPolizas();
                    oReg.MsgError = "Conexión inválida";
                    Resultado = oReg;
                }
                _Transaccion.Conexion.Close();
                return Resultado;
            }
            catch (Exception ex)
            {
                TRegPolizas oReg = new TRegPolizas();
                oReg.MsgError = ex.Message;
                Resultado = oReg;
                Metodos.Save_Msg(this, ex.Message, "PL_Polizas_Consulta");
                return Resultado;
            }
        }

        /// <summary>
        /// Returns the matching Polizas or one MsgError record. Its catch logs and reports the
        /// error without RollBack, as no transaction was opened.
        /// </summary>
        public List<TRegPolizas> PL_Polizas_Listar(string pConexion, ParamFilter pParam)
        {
            List<TRegPolizas> Lista = new List<TRegPolizas>();
            try
            {
                if (ValidarConexion(pConexion))
                {
                    _Polizas = new TPolizas(_Transaccion.Conexion);

                    if (_Polizas.Listar(pParam)) { Lista = _Polizas.ColsList; }
                    else
                    {
                        TRegPolizas oReg = new TRegPolizas();
                        oReg.MsgError = _Polizas.MsgError;
                        Lista.Add(oReg);
                    }
                }
                else
                {
                    TRegPolizas oReg = new TRegPolizas();
                    oReg.MsgError = "Conexión inválida";
                    Lista.Add(oReg);
                }
                _Transaccion.Conexion.Close();
                return Lista;
            }
            catch (Exception ex)
            {
                TRegPolizas oReg = new TRegPolizas();
                oReg.MsgError = ex.Message;
                Lista.Add(oReg);
                Metodos.Save_Msg(this, ex.Message, "PL_Polizas_Listar");
                return Lista;
            }
        }

        /// <summary>
        /// Inserts a Polizas record and returns its id from Cols as text on success. On failure it
        /// returns the data layer's MsgError or "Conexión inválida".
        /// </summary>
        public string PL_Polizas_Guardar(string pConexion, TRegPolizas pPL_Polizas)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string Resultado = "";
                if (ValidarConexion(pConexion))
                {
                    _Polizas = new TPolizas(_Transaccion.Conexion);
                    _Polizas.Cols = pPL_Polizas;

                    if (!_Polizas.Guardar())
                    { _Transaccion.RollBack(); Resultado = _Polizas.MsgError; }
                    else
                    { Resultado = _Polizas.Cols.id.ToString(); }

                }
                else
                { _Transaccion.RollBack(); Resultado = "Conexión inválida"; }
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return Resultado;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                Metodos.Save_Msg(this, ex.Message, "PL_Polizas_Guardar");
                return ex.Message;
            }
        }

        /// <summary>
        /// Updates the Polizas record whose key is in pPL_Polizas and returns "" on success or the
        /// error message.
        /// </summary>
        public string PL_Polizas_Modificar(string pConexion, TRegPolizas pPL_Polizas)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string Resultado = "";
                if (ValidarConexion(pConexion))
                {
                    _Polizas = new TPolizas(_Transaccion.Conexion);
                    _Polizas.Cols = pPL_Polizas;

                    if (!_Polizas.Modificar())
                    { _Transaccion.RollBack(); Resultado = _Polizas.MsgError; }
                }
                else
                { _Transaccion.RollBack(); Resultado = "Conexión inválida"; }

                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return Resultado;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                Metodos.Save_Msg(this, ex.Message, "PL_Polizas_Modificar");
                return ex.Message;
            }
        }

        /// <summary>
        /// Deletes by Empresa and id together; both key fields are set on a freshly constructed
        /// Cols, and "" means success.
        /// </summary>
        public string PL_Polizas_Eliminar(string pConexion, int pEmpresa, int pId)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string Resultado = "";
                if (ValidarConexion(pConexion))
                {
                    _Polizas = new TPolizas(_Transaccion.Conexion);
                    _Polizas.Cols.Empresa = pEmpresa;
                    _Polizas.Cols.id = pId;

                    if (!_Polizas.Eliminar())
                    { _Transaccion.RollBack(); Resultado = _Polizas.MsgError; }
                }
                else
                { _Transaccion.RollBack(); Resultado = "Conexión inválida"; }

                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return Resultado;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                Metodos.Save_Msg(this, ex.Message, "PL_Polizas_Eliminar");
                return ex.Message;
            }
        }

        //****************************************************************************************


        //Polizas
        public TRegPolizas Polizas_Consulta(string pConexion, int pEmpresa, int pid)
        {
            // Same lookup as PL_Polizas_Consulta, over the same TPolizas data object and the same
            // key (Empresa, id), with an identical result contract.
            TRegPolizas Resultado = new TRegPolizas();
            try
            {
                _Polizas = new TPolizas(_Transaccion.Conexion);
                if (ValidarConexion(pConexion))
                {
                    _Polizas = new TPolizas(_Transaccion.Conexion);
                    _Polizas.Cols.Empresa = pEmpresa;
                    _Polizas.Cols.id = pid;

                    if (_Polizas.ListKey())
                    {
                        Resultado = _Polizas.Cols;
                    }
                    else
                    {
                        Resultado.MsgError = _Polizas.MsgError;
                    }
                }
                else
                {
                    TRegPolizas oReg = new TRegPolizas();
                    oReg.MsgError = "Conexión inválida";

                    Resultado = oReg;
                }

                _Transaccion.Conexion.Close();
                return Resultado;
            }
            catch (Exception ex)
            {
                TRegPolizas oReg = new TRegPolizas();
                oReg.MsgError = ex.Message;

                Resultado = oReg;

                Metodos.Save_Msg(this, ex.Message, "Polizas_Consulta ");
                return Resultado;
            }
        }


        /// <summary>
        /// Same as PL_Polizas_Listar, except that its catch block also calls RollBack on the shared
        /// transaction.
        /// </summary>
        public List<TRegPolizas> Polizas_Listar(string pConexion, ParamFilter pParam)
        {
            List<TRegPolizas> Lista = new List<TRegPolizas>();
            try
            {
                if (ValidarConexion(pConexion))
                {
                    _Polizas = new TPolizas(_Transaccion.Conexion);

                    if (_Polizas.Listar(pParam))
                    {
                        Lista = _Polizas.ColsList;
                    }
                    else
                    {
                        TRegPolizas oReg = new TRegPolizas();
                        oReg.MsgError = _Polizas.MsgError;

                        Lista.Add(oReg);
                    }
                }
                else
                {
                    TRegPolizas oReg = new TRegPolizas();
                    oReg.MsgError = "Conexión inválida";

                    Lista.Add(oReg);
                }

                _Transaccion.Conexion.Close();

                return Lista;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                TRegPolizas oReg = new TRegPolizas();
                oReg.MsgError = ex.Message;

                Lista.Add(oReg);

                Metodos.Save_Msg(this, ex.Message, "Polizas_Listar ");
                return Lista;
            }
        }

        /// <summary>
        /// Inserts through TPolizas. Each failure branch rolls back and returns at once, so Commit
        /// runs only after a successful Guardar. Success returns the id, e.g. "42" when Guardar
        /// leaves id 42 in Cols.
        /// </summary>
        public string Polizas_Guardar(string pConexion, TRegPolizas pPolizas)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string Resultado = "";
                if (ValidarConexion(pConexion))
                {
                    _Polizas = new TPolizas(_Transaccion.Conexion);
                    _Polizas.Cols = pPolizas;

                    if (!_Polizas.Guardar())
                    {
                        _Transaccion.RollBack();
                        return Resultado = _Polizas.MsgError;
                    }
                    else
                    {
                        Resultado = _Polizas.Cols.id.ToString();
                    }

                }
                else
                {
                    _Transaccion.RollBack();
                    return Resultado = "Conexión inválida";
                }

                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return Resultado;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                Metodos.Save_Msg(this, ex.Message, "Polizas_Guardar ");
                return ex.Message;
            }
        }

        /// <summary>
        /// Updates the Polizas record keyed in pPolizas, rolling back and returning MsgError at
        /// once on failure; "" means success.
        /// </summary>
        public string Polizas_Modificar(string pConexion, TRegPolizas pPolizas)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string Resultado = "";
                if (ValidarConexion(pConexion))
                {
                    _Polizas = new TPolizas(_Transaccion.Conexion);
                    _Polizas.Cols = pPolizas;

                    if (!_Polizas.Modificar())
                    {
                        _Transaccion.RollBack();
                        return Resultado = _Polizas.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return Resultado = "Conexión inválida";
                }

                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return Resultado;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                Metodos.Save_Msg(this, ex.Message, "Polizas_Modificar ");
                return ex.Message;
            }
        }

        /// <summary>
        /// Deletes the Polizas row keyed by Empresa and pid; it rolls back and returns MsgError on
        /// failure, and returns "" on success.
        /// </summary>
        public string Polizas_Eliminar(string pConexion, int pEmpresa, int pid)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string Resultado = "";
                if (ValidarConexion(pConexion))
                {
                    _Polizas = new TPolizas(_Transaccion.Conexion);
                    _Polizas.Cols.Empresa = pEmpresa;
                    _Polizas.Cols.id = pid;

                    if (!_Polizas.Eliminar())
                    {
                        _Transaccion.RollBack();
                        return Resultado = _Polizas.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return Resultado = "Conexión inválida";
                }

                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return Resultado;

            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                Metodos.Save_Msg(this, ex.Message, "Polizas_Eliminar ");
                return ex.Message;
            }
        }

        //**************************************************
        //PROVISIONES EMPLEADO
        //**************************************************
        public TRegProvEmpleado ProvEmpleado_Consulta(string pConexion, int pEmpresa, int pEmpleado,
            int pProvision, int pTipoPlanilla, int pNumNomina, int pMes, int pAno)
        {
            // Looks up one provision row by a seven-part key: company, employee, provision,
            // planilla type, NumNomina, month and year. All seven are copied into Cols before
            // ListKey.
            TRegProvEmpleado Resultado = new TRegProvEmpleado();

            try
            {
                _ProvEmpleado = new TProvEmpleado(_Transaccion.Conexion);
                if (ValidarConexion(pConexion))
                {
                    _ProvEmpleado = new TProvEmpleado(_Transaccion.Conexion);
                    _ProvEmpleado.Cols.Empresa = pEmpresa;
                    _ProvEmpleado.Cols.Empleado = pEmpleado;
                    _ProvEmpleado.Cols.Provision = pProvision;
                    _ProvEmpleado.Cols.TipoPlanilla = pTipoPlanilla;
                    _ProvEmpleado.Cols.NumNomina = pNumNomina;
                    _ProvEmpleado.Cols.Mes = pMes;
                    _ProvEmpleado.Cols.Ano = pAno;

                    // When ListKey returns false, the blank record is returned as is with MsgError
                    // left unset, so the caller gets an empty record rather than an error text.
                    if (_ProvEmpleado.ListKey())
                    {
                        Resultado = _ProvEmpleado.Cols;
                    }
                }
                else
                {
                    TRegProvEmpleado oReg = new TRegProvEmpleado();
                    oReg.MsgError = "Conexión inválida";

                    Resultado = oReg;
                }

                _Transaccion.Conexion.Close();
                return Resultado;
            }
            catch (Exception ex)
            {
                TRegProvEmpleado oReg = new TRegProvEmpleado();
                oReg.MsgError = ex.Message;

                Resultado = oReg;

                Metodos.Save_Msg(this, ex.Message, "ProvEmpleado_Consulta ");
                return Resultado;
            }
        }


        /// <summary>
        /// Lists provision rows matching pParam with the same in-band contract: ColsList on
        /// success, one MsgError record on failure.
        /// </summary>
        public List<TRegProvEmpleado> ProvEmpleado_Listar(string pConexion, ParamFilter pParam)
        {
            List<TRegProvEmpleado> Lista = new List<TRegProvEmpleado>();
            try
            {
                if (ValidarConexion(pConexion))
                {
                    _ProvEmpleado = new TProvEmpleado(_Transaccion.Conexion);

                    if (_ProvEmpleado.Listar(pParam))
                    {
                        Lista = _ProvEmpleado.ColsList;
                    }
                    else
                    {
                        TRegProvEmpleado oReg = new TRegProvEmpleado();
                        oReg.MsgError = _ProvEmpleado.MsgError;

                        Lista.Add(oReg);
                    }
                }
                else
                {
                    TRegProvEmpleado oReg = new TRegProvEmpleado();
                    oReg.MsgError = "Conexión inválida";

                    Lista.Add(oReg);
                }

                _Transaccion.Conexion.Close();

                return Lista;
            }
            catch (Exception ex)
            {
                // The exception is logged and returned as a single MsgError record after RollBack,
                // so callers always receive a list.
                _Transaccion.RollBack();
                TRegProvEmpleado oReg = new TRegProvEmpleado();
                oReg.MsgError = ex.Message;

                Lista.Add(oReg);

                Metodos.Save_Msg(this, ex.Message, "ProvEmpleado_Listar ");
                return Lista;
            }
        }
    }
}
