/*
 * Provides the business-layer operations for office accounts, accounting provision accounts and
 * attendance control headers, plus a pay-stub header lookup. Each operation hands the work to a
 * table object built on the shared _Transaccion connection. Write methods begin a transaction,
 * check the caller's connection string with ValidarConexion, fill the table object's Cols and call
 * Guardar, Modificar or Eliminar. They then commit, or roll back and return the error text. Most
 * read methods open no transaction and report failure through a MsgError field on the returned
 * record or list instead of throwing. Batch methods upsert each row by key lookup inside one
 * transaction, and the attendance apply method turns hour counts into temporary pay items before
 * stamping each record; caught exceptions are logged through Metodos.Save_Msg under the method's
 * name.
 */
using System;
using System.Collections.Generic;
using WELVAVEX.AccesoDatos;
using WELVAVEX.AccesoTablas;
using WELVAVEX.Mensajes;
using WELVAVEX.Planillas;
using System.Data.SqlClient;
using WELVAVEX.Generales;

namespace WELVAVEX.ControlBusiness
{
    public partial class TPlanilla : TControlBusiness
    {
        #region CTAS OFICINA

        /// <summary>
        /// Returns an empty string on success, otherwise the error message. Callers must test for
        /// an empty string rather than expect an exception.
        /// </summary>
        public string CtasOficinas_GuardarLista(string pConexion, List<TRegCtasOficinas> pListCtasOficinas)
        {
            try
            {
                // The transaction is begun before the connection string is checked, so the
                // invalid-connection branch below must roll back as well.
                _Transaccion.BeginTransaction();
                string result = "";
                // When ValidarConexion returns false, no row is written and the fixed text
                // "Conexión inválida" goes back to the caller in place of a table error.
                if (ValidarConexion(pConexion))
                {
                    // All rows share one transaction. The first failing row rolls back every row
                    // saved before it, and an empty list commits with no changes.
                    foreach (TRegCtasOficinas pCtasOficinas in pListCtasOficinas)
                    {
                        // A fresh table object is built for every row on the transaction's
                        // connection, so the key, Cols and MsgError of the previous row never
                        // carry into the next lookup.
                        _CtasOficinas = new TCtasOficinas(_Transaccion.Conexion);
                        // The lookup key is the seven values Empresa, Area, Depto, Seccion,
                        // Oficina, Ingreso and Tipo; only these are set before ListKey.
                        _CtasOficinas.Cols.Empresa = pCtasOficinas.Empresa;
                        _CtasOficinas.Cols.Area = pCtasOficinas.Area;
                        _CtasOficinas.Cols.Depto = pCtasOficinas.Depto;
                        _CtasOficinas.Cols.Seccion = pCtasOficinas.Seccion;
                        _CtasOficinas.Cols.Oficina = pCtasOficinas.Oficina;
                        _CtasOficinas.Cols.Ingreso = pCtasOficinas.Ingreso;
                        _CtasOficinas.Cols.Tipo = pCtasOficinas.Tipo;

                        // When the office key already exists, the row is updated; otherwise it is
                        // inserted. The key fields are copied first because ListKey searches by
                        // them.
                        if (_CtasOficinas.ListKey())
                        {
                            //Modificar
                            _CtasOficinas.Cols = pCtasOficinas;
                            // Cols has just been replaced by the caller's whole record, so
                            // anything ListKey loaded is discarded and every column written comes
                            // from the input.
                            if (!_CtasOficinas.Modificar())
                            {
                                _Transaccion.RollBack();
                                // The message returned is whatever the table object left in
                                // MsgError for the row that failed; later rows in the list are not
                                // attempted.
                                return result = _CtasOficinas.MsgError;
                            }
                        }
                        else
                        {
                            //Guardar
                            _CtasOficinas.Cols = pCtasOficinas;
                            if (!_CtasOficinas.Guardar())
                            {
                                _Transaccion.RollBack();
                                return result = _CtasOficinas.MsgError;
                            }
                        }
                    }

                }
                else
                {
                    _Transaccion.RollBack();
                    return result = "Conexión inválida";
                }
                // Commit runs once, after the loop has handled every row; the Close that follows
                // is reached only on this success path, not after the rollback returns above.
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return result;
            }
            catch (Exception e)
            {
                _Transaccion.RollBack();
                // The exception text is both logged under this method's label and returned, so the
                // caller sees the same message as the log.
                Metodos.Save_Msg(this, e.Message, "CtasOficinas_GuardarLista ");
                return e.Message;
            }
        }

        /// <summary>
        /// Updates one office account from the caller's record without a prior key lookup; whether
        /// a missing row counts as a failure is left to Modificar and its MsgError.
        /// </summary>
        public string CtasOficinas_Modificar(string pConexion, TRegCtasOficinas pCtasOficinas)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string result = "";
                if (ValidarConexion(pConexion))
                {
                    _CtasOficinas = new TCtasOficinas(_Transaccion.Conexion);
                    // The whole caller record becomes Cols, so the key and all other columns are
                    // taken from it as given.
                    _CtasOficinas.Cols = pCtasOficinas;
                    if (!_CtasOficinas.Modificar())
                    {
                        _Transaccion.RollBack();
                        return result = _CtasOficinas.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return result = "Conexión inválida";
                }
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return result;
            }
            catch (Exception e)
            {
                _Transaccion.RollBack();
                Metodos.Save_Msg(this, e.Message, "CtasOficinas_Modificar ");
                return e.Message;
            }
        }

        /// <summary>
        /// Deletes one office account; the seven parameters map one to one onto the key fields of
        /// the same name in Cols.
        /// </summary>
        public string CtasOficinas_Eliminar(string pConexion, int pEmpresa, int pArea, int pDepto, int pSeccion, int pOficina, int pIngreso, string pTipo)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string result = "";
                if (ValidarConexion(pConexion))
                {
                    _CtasOficinas = new TCtasOficinas(_Transaccion.Conexion);
                    _CtasOficinas.Cols.Empresa = pEmpresa;
                    _CtasOficinas.Cols.Area = pArea;
                    _CtasOficinas.Cols.Depto = pDepto;
                    _CtasOficinas.Cols.Seccion = pSeccion;
                    _CtasOficinas.Cols.Oficina = pOficina;
                    _CtasOficinas.Cols.Ingreso = pIngreso;
                    _CtasOficinas.Cols.Tipo = pTipo;
                    // A false from Eliminar rolls back and returns MsgError; on success the method
                    // commits and returns an empty string.
                    if (!_CtasOficinas.Eliminar())
                    {
                        _Transaccion.RollBack();
                        return result = _CtasOficinas.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return result = "Conexión inválida";
                }
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return result;
            }
            catch (Exception e)
            {
                _Transaccion.RollBack();
                Metodos.Save_Msg(this, e.Message, "CtasOficinas_Eliminar ");
                return e.Message;
            }
        }
        #endregion

        #region CUENTAS DE PROVISION CONTABLE

        /// <summary>
        /// Returns an empty record when the key is not found. Only a connection failure or an
        /// exception sets MsgError. No transaction is opened because this only reads.
        /// </summary>
        public TRegCtasProvision CtasProvision_Consulta(string pConexion, int pEmpresa, int pArea, int pDepto, int pSeccion, int pOficina, int pProvision)
        {
            // This blank record is what the caller receives when ListKey finds no matching row,
            // and in that case it carries no MsgError.
            TRegCtasProvision result = new TRegCtasProvision();
            try
            {
                _CtasProvision = new TCtasProvision(_Transaccion.Conexion);
                if (ValidarConexion(pConexion))
                {
                    // The provision key is six values ending in Provision, in place of the Ingreso
                    // and Tipo used for office accounts.
                    _CtasProvision = new TCtasProvision(_Transaccion.Conexion);
                    _CtasProvision.Cols.Empresa = pEmpresa;
                    _CtasProvision.Cols.Area = pArea;
                    _CtasProvision.Cols.Depto = pDepto;
                    _CtasProvision.Cols.Seccion = pSeccion;
                    _CtasProvision.Cols.Oficina = pOficina;
                    _CtasProvision.Cols.Provision = pProvision;

                    // On a match the table object's own Cols record, as filled by ListKey, is
                    // returned.
                    if (_CtasProvision.ListKey())
                    {
                        result = _CtasProvision.Cols;

                    }

                }
                else
                {
                    result = new TRegCtasProvision { MsgError = "Conexión inválida" };
                }
                // Close is reached on the found, not-found and invalid-connection paths, because
                // the invalid branch falls through to here, but not when an exception is thrown.
                _Transaccion.Conexion.Close();
                return result;
            }
            catch (Exception e)
            {
                // The catch builds a separate blank record, so the caller never gets a partly
                // filled row together with the error text.
                TRegCtasProvision result2 = new TRegCtasProvision();
                result2.MsgError = e.Message;
                result = result2;
                Metodos.Save_Msg(this, e.Message, "CtasProvision_Consulta ");
                return result;
            }
        }

        /// <summary>
        /// Lists provision accounts; the caller's ParamFilter is passed to the table object's
        /// Listar as is.
        /// </summary>
        public List<TRegCtasProvision> CtasProvision_Listar(string pConexion, ParamFilter pParam)
        {
            List<TRegCtasProvision> result = new List<TRegCtasProvision>();
            try
            {
                if (ValidarConexion(pConexion))
                {
                    _CtasProvision = new TCtasProvision(_Transaccion.Conexion);
                    // On failure the list holds a single entry carrying MsgError. Callers must
                    // check that entry before treating the list as data.
                    if (_CtasProvision.Listar(pParam))
                    {
                        // On success the list is ColsList itself, so a query with no rows yields
                        // an empty list with no error entry; only a failure adds one.
                        result = _CtasProvision.ColsList;
                    }
                    else
                    {
                        result.Add(new TRegCtasProvision { MsgError = _CtasProvision.MsgError });
                    }
                }
                else
                {
                    // An invalid connection is reported the same way as a query failure: one entry
                    // whose only useful field is MsgError.
                    result.Add(new TRegCtasProvision { MsgError = "Conexión inválida" });
                }
                _Transaccion.Conexion.Close();
                return result;
            }
            catch (Exception e)
            {
                _Transaccion.RollBack();
                result.Add(new TRegCtasProvision { MsgError = e.Message });
                Metodos.Save_Msg(this, e.Message, "CtasProvision_Listar ");
                return result;
            }
        }

        /// <summary>
        /// Lists the provision accounts of one office; only the five office fields of the key are
        /// set and Provision is not, so the filter stops at the office level.
        /// </summary>
        public List<TRegCtasProvision> Listar_CtasProvisionContables(string pConexion, int pEmpresa, int pArea, int pDepto, int pSeccion, int pOficina)
        {
            List<TRegCtasProvision> result = new List<TRegCtasProvision>();
            try
            {
                if (ValidarConexion(pConexion))
                {
                    _CtasProvision = new TCtasProvision(_Transaccion.Conexion);
                    _CtasProvision.Cols.Empresa = pEmpresa;
                    _CtasProvision.Cols.Area = pArea;
                    _CtasProvision.Cols.Depto = pDepto;
                    _CtasProvision.Cols.Seccion = pSeccion;
                    _CtasProvision.Cols.Oficina = pOficina;

                    // Listar_CtasProvisionContables reads its filter from Cols, which is why the
                    // five fields are set on Cols here rather than passed as arguments.
                    if (_CtasProvision.Listar_CtasProvisionContables())
                    {
                        result = _CtasProvision.ColsList;
                    }
                    else
                    {
                        // Failure follows the same single error-entry convention as
                        // CtasProvision_Listar.
                        result.Add(new TRegCtasProvision { MsgError = _CtasProvision.MsgError });
                    }
                }
                else
                {
                    result.Add(new TRegCtasProvision { MsgError = "Conexión inválida" });
                }
                _Transaccion.Conexion.Close();
                return result;
            }
            catch (Exception e)
            {
                _Transaccion.RollBack();
                result.Add(new TRegCtasProvision { MsgError = e.Message });
                Metodos.Save_Msg(this, e.Message, "CtasOficinas_Listar ");
                return result;
            }
        }

        /// <summary>
        /// Inserts one provision account in its own transaction.
        /// </summary>
        public string CtasProvision_Guardar(string pConexion, TRegCtasProvision pCtasProvision)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string result = "";
                if (ValidarConexion(pConexion))
                {
                    _CtasProvision = new TCtasProvision(_Transaccion.Conexion);
                    // The caller's record becomes Cols, so Guardar works on the values exactly as
                    // the caller sent them.
                    _CtasProvision.Cols = pCtasProvision;
                    if (!_CtasProvision.Guardar())
                    {
                        _Transaccion.RollBack();
                        return result = _CtasProvision.MsgError;
                    }
                    // On success this returns the provision number from Cols after Guardar, not an
                    // empty string. Callers read the return value as the number unless Guardar
                    // failed.
                    result = _CtasProvision.Cols.Provision.ToString();
                }
                else
                {
                    _Transaccion.RollBack();
                    return result = "Conexión inválida";
                }
                // An exception thrown by Commit or Close goes to the catch, which returns the
                // exception text in place of the provision number already placed in result.
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return result;
            }
            catch (Exception e)
            {
                _Transaccion.RollBack();
                Metodos.Save_Msg(this, e.Message, "CtasProvision_Guardar ");
                return e.Message;
            }
        }

        /// <summary>
        /// Upserts a list of provision accounts row by row in one transaction, using the same
        /// lookup-then-update-or-insert rule as CtasOficinas_GuardarLista; an empty list commits
        /// with no changes.
        /// </summary>
        public string CtasProvision_GuardarLista(string pConexion, List<TRegCtasProvision> pListCtasProvision)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string result = "";
                if (ValidarConexion(pConexion))
                {
                    foreach (TRegCtasProvision pCtasProvision in pListCtasProvision)
                    {
                        _CtasProvision = new TCtasProvision(_Transaccion.Conexion);
                        _CtasProvision = new TCtasProvision(_Transaccion.Conexion);
                        _CtasProvision.Cols.Empresa = pCtasProvision.Empresa;
                        _CtasProvision.Cols.Area = pCtasProvision.Area;
                        _CtasProvision.Cols.Depto = pCtasProvision.Depto;
                        _CtasProvision.Cols.Seccion = pCtasProvision.Seccion;
                        _CtasProvision.Cols.Oficina = pCtasProvision.Oficina;
                        // These six values are the only fields ListKey needs; the rest of the
                        // caller's record is applied after the lookup.
                        _CtasProvision.Cols.Provision = pCtasProvision.Provision;

                        // The key is Empresa, Area, Depto, Seccion, Oficina and Provision. An
                        // existing key is updated and a new one is inserted, all in one
                        // transaction.
                        if (_CtasProvision.ListKey())
                        {
                            //Modificar
                            _CtasProvision.Cols = pCtasProvision;
                            // As with office accounts, Cols has been swapped for the caller's full
                            // record before the update.
                            if (!_CtasProvision.Modificar())
                            {
                                _Transaccion.RollBack();
                                // The first row that fails stops the loop and undoes every row
                                // saved earlier in the list.
                                return result = _CtasProvision.MsgError;
                            }
                        }
                        else
                        {
                            //Guardar
                            _CtasProvision.Cols = pCtasProvision;
                            if (!_CtasProvision.Guardar())
                            {
                                _Transaccion.RollBack();
                                return result = _CtasProvision.MsgError;
                            }
                        }
                    }

                }
                else
                {
                    _Transaccion.RollBack();
                    return result = "Conexión inválida";
                }
                // Commit happens only after every row in the list has been updated or inserted.
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return result;
            }
            catch (Exception e)
            {
                _Transaccion.RollBack();
                Metodos.Save_Msg(this, e.Message, "CtasProvision_Guardar ");
                return e.Message;
            }
        }

        /// <summary>
        /// Updates one provision account from the caller's record; unlike CtasProvision_Guardar it
        /// returns an empty string on success, not the provision number.
        /// </summary>
        public string CtasProvision_Modificar(string pConexion, TRegCtasProvision pCtasProvision)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string result = "";
                if (ValidarConexion(pConexion))
                {
                    _CtasProvision = new TCtasProvision(_Transaccion.Conexion);
                    _CtasProvision.Cols = pCtasProvision;
                    // Modificar uses the key fields inside the caller's record to find the row,
                    // since nothing else is set on Cols.
                    if (!_CtasProvision.Modificar())
                    {
                        _Transaccion.RollBack();
                        return result = _CtasProvision.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return result = "Conexión inválida";
                }
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return result;
            }
            catch (Exception e)
            {
                _Transaccion.RollBack();
                Metodos.Save_Msg(this, e.Message, "CtasProvision_Modificar ");
                return e.Message;
            }
        }

        /// <summary>
        /// Deletes one provision account by its six key values.
        /// </summary>
        public string CtasProvision_Eliminar(string pConexion, int pEmpresa, int pArea, int pDepto, int pSeccion, int pOficina, int pProvision)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string result = "";
                if (ValidarConexion(pConexion))
                {
                    _CtasProvision = new TCtasProvision(_Transaccion.Conexion);
                    _CtasProvision.Cols.Empresa = pEmpresa;
                    _CtasProvision.Cols.Area = pArea;
                    _CtasProvision.Cols.Depto = pDepto;
                    _CtasProvision.Cols.Seccion = pSeccion;
                    _CtasProvision.Cols.Oficina = pOficina;
                    _CtasProvision.Cols.Provision = pProvision;
                    // A false from Eliminar rolls back and returns MsgError; success commits and
                    // returns an empty string.
                    if (!_CtasProvision.Eliminar())
                    {
                        _Transaccion.RollBack();
                        return result = _CtasProvision.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return result = "Conexión inválida";
                }
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return result;
            }
            catch (Exception e)
            {
                _Transaccion.RollBack();
                Metodos.Save_Msg(this, e.Message, "CtasProvision_Eliminar ");
                return e.Message;
            }
        }
        #endregion

        #region CONTROL ENTRADAS

        /// <summary>
        /// Looks up one attendance header by ID, Empresa, Sucursal and Empleado; an unmatched key
        /// returns a blank record with no MsgError.
        /// </summary>
        public TRegControlEntradasEncabezado ControlEntradasEncabezado_Consulta(string pConexion, long pID, int pEmpresa, int pSucursal, int pEmpleado)
        {
            TRegControlEntradasEncabezado result = new TRegControlEntradasEncabezado();
            try
            {
                if (ValidarConexion(pConexion))
                {
                    _ControlEntradasEncabezado = new TControlEntradasEncabezado(_Transaccion.Conexion);
                    // TOperacion is a separate business object; its branch lookup is given a
                    // filter in which only Empresa is set.
                    TOperacion _Operacion = new TOperacion();
                    List<TRegSucursal> _ListaSuc = new List<TRegSucursal>();
                    ParamFilter _ParamFilter = new ParamFilter();
                    _ParamFilter.Empresa = pEmpresa;
                    // The branch list for the company is loaded before the lookup and handed to
                    // the data object, which expects ListaSuc to be set.
                    _ListaSuc = _Operacion.Sucursal_ListarSinVal(_ParamFilter);
                    _ControlEntradasEncabezado.ListaSuc = _ListaSuc;
                    _ControlEntradasEncabezado.Cols.ID = pID;
                    _ControlEntradasEncabezado.Cols.Empresa = pEmpresa;
                    _ControlEntradasEncabezado.Cols.Sucursal = pSucursal;
                    _ControlEntradasEncabezado.Cols.Empleado = pEmpleado;

                    // On a match the returned record is the table object's Cols after ListKey has
                    // filled it.
                    if (_ControlEntradasEncabezado.ListKey())
                    {
                        result = _ControlEntradasEncabezado.Cols;

                    }

                }
                else
                {
                    // The connection failure is carried in MsgError of an otherwise blank record,
                    // so callers check MsgError rather than testing for null.
                    result = new TRegControlEntradasEncabezado { MsgError = "Conexión inválida" };
                }
                _Transaccion.Conexion.Close();
                return result;
            }
            catch (Exception e)
            {
                // The catch discards any partly filled result and returns a fresh record holding
                // only the exception text.
                TRegControlEntradasEncabezado result2 = new TRegControlEntradasEncabezado();
                result2.MsgError = e.Message;
                result = result2;
                Metodos.Save_Msg(this, e.Message, "ControlEntradasEncabezado_Consulta ");
                return result;
            }
        }

        /// <summary>
        /// Lists attendance headers for a filter; on failure the list holds one entry carrying
        /// MsgError.
        /// </summary>
        public List<TRegControlEntradasEncabezado> ControlEntradasEncabezado_Listar(string pConexion, ParamFilter pParam)
        {
            List<TRegControlEntradasEncabezado> result = new List<TRegControlEntradasEncabezado>();
            try
            {
                if (ValidarConexion(pConexion))
                {
                    _ControlEntradasEncabezado = new TControlEntradasEncabezado(_Transaccion.Conexion);
                    TOperacion _Operacion = new TOperacion();
                    List<TRegSucursal> _ListaSuc = new List<TRegSucursal>();
                    // Here the caller's whole filter, not just Empresa, is used to load the
                    // branches, and the same filter then drives the header query.
                    _ListaSuc = _Operacion.Sucursal_ListarSinVal(pParam);
                    _ControlEntradasEncabezado.ListaSuc = _ListaSuc;
                    // ListaSuc must be assigned before Listar, matching the order used in
                    // ControlEntradasEncabezado_Consulta.
                    if (_ControlEntradasEncabezado.Listar(pParam))
                    {
                        result = _ControlEntradasEncabezado.ColsList;
                    }
                    else
                    {
                        result.Add(new TRegControlEntradasEncabezado { MsgError = _ControlEntradasEncabezado.MsgError });
                    }
                }
                else
                {
                    result.Add(new TRegControlEntradasEncabezado { MsgError = "Conexión inválida" });
                }
                _Transaccion.Conexion.Close();
                return result;
            }
            catch (Exception e)
            {
                _Transaccion.RollBack();
                result.Add(new TRegControlEntradasEncabezado { MsgError = e.Message });
                Metodos.Save_Msg(this, e.Message, "ControlEntradasEncabezado_Listar ");
                return result;
            }
        }

        /// <summary>
        /// Works the same way as ControlEntradasEncabezado_Listar but calls the table object's
        /// ListarEmpleado; the branch list is loaded from the same filter first.
        /// </summary>
        public List<TRegControlEntradasEncabezado> ControlEntradasEncabezado_ListarEmpleado(string pConexion, ParamFilter pParam)
        {
            List<TRegControlEntradasEncabezado> result = new List<TRegControlEntradasEncabezado>();
            try
            {
                if (ValidarConexion(pConexion))
                {
                    _ControlEntradasEncabezado = new TControlEntradasEncabezado(_Transaccion.Conexion);
                    TOperacion _Operacion = new TOperacion();
                    List<TRegSucursal> _ListaSuc = new List<TRegSucursal>();
                    _ListaSuc = _Operacion.Sucursal_ListarSinVal(pParam);
                    _ControlEntradasEncabezado.ListaSuc = _ListaSuc;
                    // Success returns ColsList and failure returns one error entry, the same shape
                    // as the other list methods.
                    if (_ControlEntradasEncabezado.ListarEmpleado(pParam))
                    {
                        result = _ControlEntradasEncabezado.ColsList;
                    }
                    else
                    {
                        result.Add(new TRegControlEntradasEncabezado { MsgError = _ControlEntradasEncabezado.MsgError });
                    }
                }
                else
                {
                    result.Add(new TRegControlEntradasEncabezado { MsgError = "Conexión inválida" });
                }
                _Transaccion.Conexion.Close();
                return result;
            }
            catch (Exception e)
            {
                _Transaccion.RollBack();
                result.Add(new TRegControlEntradasEncabezado { MsgError = e.Message });
                Metodos.Save_Msg(this, e.Message, "ControlEntradasEncabezado_Listar ");
                return result;
            }
        }

        /// <summary>
        /// Inserts one attendance header in its own transaction.
        /// </summary>
        public string ControlEntradasEncabezado_Guardar(string pConexion, TRegControlEntradasEncabezado pControlEntradasEncabezado)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string result = "";
                if (ValidarConexion(pConexion))
                {
                    _ControlEntradasEncabezado = new TControlEntradasEncabezado(_Transaccion.Conexion);
                    // The caller's record is used as Cols as is, so its key and columns go to
                    // Guardar unchanged.
                    _ControlEntradasEncabezado.Cols = pControlEntradasEncabezado;
                    if (!_ControlEntradasEncabezado.Guardar())
                    {
                        _Transaccion.RollBack();
                        return result = _ControlEntradasEncabezado.MsgError;
                    }
                    // On success this always returns an empty string. No generated ID is passed
                    // back to the caller.
                    result = "";
                }
                else
                {
                    _Transaccion.RollBack();
                    return result = "Conexión inválida";
                }
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return result;
            }
            catch (Exception e)
            {
                _Transaccion.RollBack();
                Metodos.Save_Msg(this, e.Message, "ControlEntradasEncabezado_Guardar ");
                return e.Message;
            }
        }

        /// <summary>
        /// Posts attendance hours as temporary pay items and marks each record with the action and
        /// user, all in one transaction. It returns an empty string on success, otherwise the first
        /// error message. An empty list commits with nothing done.
        /// </summary>
        public string ControlEntradasEncabezado_Aplicar(string pConexion, List<TRegControlEntradasEncabezado> pControlEntradasEncabezado, int pEmpresa, string pAccion, string pUsuario)
        {
            try
            {
                // One transaction spans every record in the list, together with every pay item
                // posted for them.
                _Transaccion.BeginTransaction();
                string result = "";
                if (ValidarConexion(pConexion))
                {
                    // The three table objects are built on the same transaction connection, so pay
                    // items and record updates commit or roll back together.
                    _ControlEntradasEncabezado = new TControlEntradasEncabezado(_Transaccion.Conexion);
                    _ParametrosPlanilla = new TParametrosPlanilla(_Transaccion.Conexion);
                    _IngDedTemporales = new TIngDedTemporales(_Transaccion.Conexion);
                    //cargar datos de la tabla
                    TRegParametrosPlanilla _RowParam = new TRegParametrosPlanilla();
                    // The hour-type pay item codes come from the company's payroll parameters. If
                    // no row is found when hours are to be posted, the whole batch is rolled back
                    // and an error is returned.
                    _ParametrosPlanilla.Cols.Empresa = pEmpresa;
                    // ListKey runs before pAccion is checked, so the parameter lookup happens for
                    // every action; only for "APPL" does a miss stop the batch.
                    if (!_ParametrosPlanilla.ListKey() && pAccion == "APPL")
                    {
                        _Transaccion.RollBack();
                        // When ListKey fails without setting MsgError, the fixed text "No hay
                        // parámetros de planilla" is returned in its place.
                        return result = string.IsNullOrEmpty(_ParametrosPlanilla.MsgError) ? "No hay parámetros de planilla" : _ParametrosPlanilla.MsgError;
                    }
                    // For actions other than "APPL", Cols is taken even if the lookup failed; the
                    // codes in _RowParam are read only inside the "APPL" branch.
                    _RowParam = _ParametrosPlanilla.Cols;

                    // Records are handled in list order, and the first failure ends the loop and
                    // the whole batch.
                    foreach (TRegControlEntradasEncabezado pControl in pControlEntradasEncabezado)
                    {
                        // Only the "APPL" action posts pay items. Any other action value just
                        // stamps the user and state on each record through ModificarAplicar, with
                        // no hours posted.
                        if (pAccion == "APPL")
                        {
                            // The signed adjustment folds into one bucket. A positive value adds
                            // overtime, and zero or a negative value adds its absolute value to
                            // unpaid hours. Example: Ajuste = -3 with HorasNoLab = 2 gives
                            // HorasNoLab = 5.
                            if (pControl.Ajuste > 0)
                            {
                                // This mutates the caller's list element. The adjusted hours are
                                // then written back with the record on ModificarAplicar, so
                                // running the same record again adds the adjustment a second time.
                                pControl.HorasExtra = pControl.HorasExtra + pControl.Ajuste;
                            }
                            else
                            {
                                pControl.HorasNoLab = pControl.HorasNoLab + Math.Abs(pControl.Ajuste);
                            }

                            // One pay item instance is reused for all three hour types. Each block
                            // overwrites IngresoDeduccion, Porcentaje, Cantidad and Monto, so all
                            // four must be set in every block, or values from the previous block
                            // leak into the next.
                            TRegIngDedTemporales pIngded = new TRegIngDedTemporales();
                            // Empresa, Empleado, Tipo and IndPorcMonto are set once per employee
                            // and shared by all three hour blocks; the helper's lookup key adds
                            // IngresoDeduccion, so the three hour types are told apart only by
                            // their pay item code.
                            pIngded.Empresa = pControl.Empresa;
                            pIngded.Empleado = pControl.Empleado;
                            pIngded.Tipo = "I";
                            pIngded.IndPorcMonto = "P";
                            // Only a positive count posts an item; an employee whose three counts
                            // are all zero or less gets only the record update below.
                            if (pControl.HorasExtra > 0)
                            {
                                pIngded.IngresoDeduccion = _RowParam.HorasExtraRM;
                                pIngded.Porcentaje = 150;
                                pIngded.Cantidad = pControl.HorasExtra;
                                // Overtime is paid at 150% of the hourly wage. Example: 4 hours at
                                // SalHora 10 gives 4 * (10 * 1.5) = 60.
                                pIngded.Monto = pControl.HorasExtra * (pControl.SalHora * (decimal)1.5);
                                _IngDedTemporales.Cols = pIngded;
                                // The helper is given the item and the table object whose Cols was
                                // just set to it; it updates an existing item with the same key or
                                // inserts a new one.
                                result = Procesar_IngresoDeduccionTempral(ref pIngded, ref _IngDedTemporales);
                                // The helper returns an empty string on success. Any text is an
                                // error message, and the whole batch is rolled back, including
                                // items already posted for earlier employees.
                                if (result.Trim().Length > 0)
                                {
                                    _Transaccion.RollBack();
                                    return result;
                                }
                            }
                            // HorasNoLab at this point already includes the absolute value of any
                            // zero or negative Ajuste added above.
                            if (pControl.HorasNoLab > 0)
                            {
                                pIngded.IngresoDeduccion = _RowParam.HorasNoLabRM;
                                // Unpaid hours are stored with a negative percentage and a
                                // negative amount, so the item reduces pay even though Tipo stays
                                // "I". Example: 5 hours at SalHora 10 gives -50.
                                pIngded.Porcentaje = -100;
                                pIngded.Cantidad = pControl.HorasNoLab;
                                pIngded.Monto = pControl.HorasNoLab * pControl.SalHora * -1;
                                _IngDedTemporales.Cols = pIngded;
                                result = Procesar_IngresoDeduccionTempral(ref pIngded, ref _IngDedTemporales);
                                if (result.Trim().Length > 0)
                                {
                                    _Transaccion.RollBack();
                                    return result;
                                }
                            }
                            // HorasDobles is not changed by Ajuste and posts exactly as entered.
                            if (pControl.HorasDobles > 0)
                            {
                                pIngded.IngresoDeduccion = _RowParam.HorasDoblesRM;
                                pIngded.Porcentaje = 200;
                                pIngded.Cantidad = pControl.HorasDobles;
                                // Double time is paid at 200% of the hourly wage. Example: 3 hours
                                // at SalHora 10 gives 60.
                                pIngded.Monto = pControl.HorasDobles * pControl.SalHora * 2;
                                _IngDedTemporales.Cols = pIngded;
                                result = Procesar_IngresoDeduccionTempral(ref pIngded, ref _IngDedTemporales);
                                if (result.Trim().Length > 0)
                                {
                                    _Transaccion.RollBack();
                                    return result;
                                }
                            }
                        }
                        // The record is saved after its pay items so that a failure posting hours
                        // leaves the record's state unchanged within the rolled-back transaction.
                        _ControlEntradasEncabezado.Cols = pControl;

                        // The user and the action code are written onto the record just before the
                        // update; Estado takes the raw pAccion value, so whatever action string
                        // was passed becomes the stored state.
                        _ControlEntradasEncabezado.Cols.Usuario_AplicaPL = pUsuario;
                        _ControlEntradasEncabezado.Cols.Estado = pAccion;
                        // ModificarAplicar is the update used on this path, not the plain
                        // Modificar used by ControlEntradasEncabezado_Modificar.
                        if (!_ControlEntradasEncabezado.ModificarAplicar())
                        {
                            _Transaccion.RollBack();
                            return result = _ControlEntradasEncabezado.MsgError;
                        }
                    }

                }
                else
                {
                    _Transaccion.RollBack();
                    return result = "Conexión inválida";
                }
                // Commit runs once, after every record and all of its pay items have been
                // processed.
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return result;
            }
            catch (Exception e)
            {
                // Any exception during posting or updating rolls back all records and items in the
                // batch and returns the exception text.
                _Transaccion.RollBack();
                Metodos.Save_Msg(this, e.Message, "ControlEntradasEncabezado_Guardar ");
                return e.Message;
            }
        }

        ///FUncion para procesar los ingreosos temporales
        private string Procesar_IngresoDeduccionTempral(ref TRegIngDedTemporales pIng, ref TIngDedTemporales pIngded)
        {
            List<TRegIngDedTemporales> _List = new List<TRegIngDedTemporales>();
            //Buscar para ver es un registro se debe modificar o guardar
            pIngded.Cols.Empresa = pIng.Empresa;
            // The four lookup fields are copied onto Cols before ExisteIngresDeduccion, which
            // searches by them; amount, quantity and percentage play no part in the match.
            pIngded.Cols.Empleado = pIng.Empleado;
            pIngded.Cols.IngresoDeduccion = pIng.IngresoDeduccion;
            pIngded.Cols.Tipo = pIng.Tipo;
            // True means a row with this key exists. A false result is split below by the text
            // ExisteIngresDeduccion left in MsgError.
            if (pIngded.ExisteIngresDeduccion())
            { //es un registro existente lo modifica
                // Replacing Cols with the new record overwrites the stored amount and quantity.
                // Amounts are not added to what was already posted.
                pIngded.Cols = pIng;
                if (!pIngded.Modificar())
                {
                    // Errors are returned as text and the caller rolls back; this helper never
                    // commits or rolls back the transaction itself.
                    return pIngded.MsgError;
                }
            }
            else
            { //es un ingreso y deduccion diferente lo guarda
                // A failed lookup is treated as "not found" only when the message is empty or is
                // the no-data message. Any other message is a real lookup error and is returned
                // without inserting.
                if (pIngded.MsgError == "No hay datos por mostrar" || pIngded.MsgError.Length == 0)
                {
                    pIngded.Cols = pIng;
                    // An insert happens only on the confirmed not-found path, so a lookup error
                    // can never lead to a duplicate item.
                    if (!pIngded.Guardar())
                    {
                        return pIngded.MsgError;
                    }
                }
                else
                {
                    return pIngded.MsgError;
                }
            }

            // The empty string is the success signal, which the caller tests with Trim().Length.
            return "";
        }

        /// <summary>
        /// Updates one attendance header from the caller's record with plain Modificar; it neither
        /// stamps the user or state nor posts any pay items.
        /// </summary>
        public string ControlEntradasEncabezado_Modificar(string pConexion, TRegControlEntradasEncabezado pControlEntradasEncabezado)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string result = "";
                if (ValidarConexion(pConexion))
                {
                    _ControlEntradasEncabezado = new TControlEntradasEncabezado(_Transaccion.Conexion);
                    _ControlEntradasEncabezado.Cols = pControlEntradasEncabezado;
                    // A false from Modificar rolls back and returns MsgError; success commits and
                    // returns an empty string.
                    if (!_ControlEntradasEncabezado.Modificar())
                    {
                        _Transaccion.RollBack();
                        return result = _ControlEntradasEncabezado.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return result = "Conexión inválida";
                }
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return result;
            }
            catch (Exception e)
            {
                _Transaccion.RollBack();
                Metodos.Save_Msg(this, e.Message, "ControlEntradasEncabezado_Modificar ");
                return e.Message;
            }
        }

        /// <summary>
        /// Deletes one attendance header by the same four key values that
        /// ControlEntradasEncabezado_Consulta uses for lookup.
        /// </summary>
        public string ControlEntradasEncabezado_Eliminar(string pConexion, long pID, int pEmpresa, int pSucursal, int pEmpleado)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string result = "";
                if (ValidarConexion(pConexion))
                {
                    _ControlEntradasEncabezado = new TControlEntradasEncabezado(_Transaccion.Conexion);
                    _ControlEntradasEncabezado.Cols.ID = pID;
                    _ControlEntradasEncabezado.Cols.Empresa = pEmpresa;
                    _ControlEntradasEncabezado.Cols.Sucursal = pSucursal;
                    _ControlEntradasEncabezado.Cols.Empleado = pEmpleado;
                    // Only the key is set on Cols, so Eliminar needs nothing else from the record.
                    if (!_ControlEntradasEncabezado.Eliminar())
                    {
                        _Transaccion.RollBack();
                        return result = _ControlEntradasEncabezado.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return result = "Conexión inválida";
                }
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return result;
            }
            catch (Exception e)
            {
                _Transaccion.RollBack();
                Metodos.Save_Msg(this, e.Message, "ControlEntradasEncabezado_Eliminar ");
                return e.Message;
            }
        }
        #endregion

        #region Colillas
        /// <summary>
        /// Unlike the other methods, this one returns null on failure and leaves the message in
        /// MsgErrores or _MsgError. Exceptions are not caught here. ptipoColilla is not used in the
        /// query.
        /// </summary>
        public TRegColilla Consulta_InfoColilla(string pConexion, int pEmpresa, int pTipoPlanilla, int pEmpleado, int ptipoColilla)
        {
            // No transaction is begun and Close is not called anywhere in this method, unlike the
            // other read methods.
            if (ValidarConexion(pConexion))
            {
                TRegColilla _Cols = new TRegColilla();
                TColillaPago _Op = new TColillaPago(_Transaccion.Conexion);
                // The table method takes its arguments in the order Empresa, Empleado,
                // TipoPlanilla, which differs from this method's parameter order, so the two must
                // stay crossed over when editing the call.
                if (_Op.getInfoEncabezadoColilla(pEmpresa, pEmpleado, pTipoPlanilla))
                {
                    // On success the record filled by getInfoEncabezadoColilla is returned, and
                    // the blank _Cols created above is simply replaced.
                    _Cols = _Op.cols;
                    return _Cols;
                }
                else
                {
                    // A lookup failure is reported through MsgErrores, while the
                    // invalid-connection case below sets _MsgError, so a caller must check the
                    // right field for each case.
                    MsgErrores = _Op.MsgError;
                    return null;
                }
            }
            else
            {
                // This text reads "Conexión no valida", not the "Conexión inválida" used elsewhere
                // in this class, so any caller that compares message text must allow for both.
                _MsgError = "Conexión no valida";
                return null;
            }
        }
        #endregion
    }
}
