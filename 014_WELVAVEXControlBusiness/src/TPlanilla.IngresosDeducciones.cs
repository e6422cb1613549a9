/*
 * Provides payroll operations for temporary income and deduction entries, their distributions, the
 * income and deduction catalogue, work-day constants, and salary-book and action-detail lookups.
 * Most methods build a data object from WELVAVEX.Planillas on _Transaccion.Conexion once
 * ValidarConexion accepts the connection string. Write methods follow a fixed order. They call
 * BeginTransaction, then make the data call. On failure they call RollBack and return the error
 * text. On success they call Commit and Close, then return an empty string or a new id. Read
 * methods open no transaction and report failure through MsgError, either on a returned record or
 * as a one-record list. The salary-book and action-detail lookups have no try/catch and return
 * null when the connection string is rejected. Data objects live in instance fields that each call
 * overwrites, so all calls on one TPlanilla instance share those fields and _Transaccion.
 */
using System;
using System.Collections.Generic;
using WELVAVEX.Mensajes;
using WELVAVEX.AccesoTablas;
using WELVAVEX.Contabilidad;

namespace WELVAVEX.ControlBusiness
{
    public partial class TPlanilla : TControlBusiness
    {
        #region "IngDedTemporales"

        #region "Metodos"

        /// <summary>
        /// Método Modificar IngDedTemporales
        /// </summary>
        /// <param name="pConexion">Conexión</param>
        /// <param name="pIngDedTemporales">Registro IngDedTemporales</param>
        /// <returns>string</returns>
        public string IngDedTemporales_Modificar(string pConexion, TRegIngDedTemporales pIngDedTemporales)
        {
            // The result is an empty string on success and a message otherwise. A caller cannot
            // tell a data-layer message, the invalid-connection text and an exception message
            // apart except by their wording.
            try
            {
                // The transaction begins before the connection is checked, so every exit path, the
                // invalid-connection one included, has a transaction that RollBack can end.
                _Transaccion.BeginTransaction();
                string vresult = "";
                if (ValidarConexion(pConexion))
                {
                    // A fresh data object is built on the transaction's connection on every call
                    // and stored in the shared field, replacing whatever an earlier call left
                    // there.
                    _IngDedTemporales = new WELVAVEX.Planillas.TIngDedTemporales(_Transaccion.Conexion);
                    // Cols is set to the caller's record, so Modificar works from the key and
                    // values the caller filled in.
                    _IngDedTemporales.Cols = pIngDedTemporales;
                    if (!_IngDedTemporales.Modificar())
                    {
                        _Transaccion.RollBack();
                        // When the update fails, the transaction is rolled back and the data
                        // object's MsgError becomes the result. Close is not reached on this path.
                        return vresult = _IngDedTemporales.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return vresult = "Conexión inválida";
                }
                // Commit and Close run only after Modificar returned true. vresult is still empty
                // here, which is the success signal.
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return vresult;
            }
            catch (Exception ex)
            {
                // Any exception is rolled back, logged through Metodos.Save_Msg under this
                // method's tag, and its message is returned like any other error string.
                _Transaccion.RollBack();
                Metodos.Save_Msg(this, ex.Message, "IngDedTemporales_Modificar ");
                return ex.Message;
            }
        }

        /// <summary>
        /// Método Eliminar 
        /// </summary>
        /// <param name="pConexion">Conexión</param>
        /// <param name="pEmpresa">Empresa</param>
        /// <param name="pEmpleado">Empleado</param>
        /// <param name="pIngresoDeduccion">Ingreso o deducción</param>
        /// <param name="pTipo">Tipo</param>
        /// <returns>string</returns>
        public string IngDedTemporales_Eliminar(string pConexion, int pEmpresa, int pEmpleado, int pIngresoDeduccion, string pTipo)
        {
            // Deletes one temporary income or deduction row. It uses the same
            // empty-string-on-success contract and transaction order as
            // IngDedTemporales_Modificar.
            try
            {
                _Transaccion.BeginTransaction();
                string vresult = "";
                if (ValidarConexion(pConexion))
                {
                    _IngDedTemporales = new WELVAVEX.Planillas.TIngDedTemporales(_Transaccion.Conexion);
                    // Only these four fields are set on the new data object's Cols, so company,
                    // employee, income or deduction code, and type are the only values this method
                    // gives Eliminar.
                    _IngDedTemporales.Cols.Empresa = pEmpresa;
                    _IngDedTemporales.Cols.Empleado = pEmpleado;
                    _IngDedTemporales.Cols.IngresoDeduccion = pIngresoDeduccion;
                    _IngDedTemporales.Cols.Tipo = pTipo;
                    if (!_IngDedTemporales.Eliminar())
                    {
                        // A failed delete is rolled back and the data object's MsgError is
                        // returned without committing or closing.
                        _Transaccion.RollBack();
                        return vresult = _IngDedTemporales.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return vresult = "Conexión inválida";
                }
                // The commit happens only after Eliminar returned true; the empty vresult tells
                // the caller the delete went through.
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return vresult;
            }
            catch (Exception ex)
            {
                // Exceptions are rolled back, logged under this method's tag and returned as their
                // message text.
                _Transaccion.RollBack();
                Metodos.Save_Msg(this, ex.Message, "IngDedTemporales_Eliminar ");
                return ex.Message;
            }
        }

        /// <summary>
        /// Método Eliminar 
        /// </summary>
        /// <param name="pConexion">Conexión</param>
        /// <param name="pIngresoDeduccionTemp">Lista de registros IngDedTemporales</param>
        /// <returns>string</returns>
        public string IngDedTemporales_ListEliminar(string pConexion, List<TRegIngDedTemporales> pIngresoDeduccionTemp)
        {
            // Deletes every record in the list inside one transaction, so either all deletes
            // commit or the first failure undoes the ones already done.
            try
            {
                _Transaccion.BeginTransaction();
                string vresult = "";
                if (ValidarConexion(pConexion))
                {
                    // One data object serves the whole loop; only its Cols changes from item to
                    // item.
                    _IngDedTemporales = new WELVAVEX.Planillas.TIngDedTemporales(_Transaccion.Conexion);

                    // An empty list skips the loop and commits with nothing deleted, returning an
                    // empty string. A null list throws in foreach and ends in the catch block.
                    foreach (var IngresoDeduccionTemp in pIngresoDeduccionTemp)
                    {
                        // Each item's own key fields drive Eliminar; none of them is taken from a
                        // parameter.
                        _IngDedTemporales.Cols = IngresoDeduccionTemp;
                        if (!_IngDedTemporales.Eliminar())
                        {
                            // Processing stops at the first failure. With three items where the
                            // second fails, RollBack undoes the first delete and the third is
                            // never tried.
                            _Transaccion.RollBack();
                            return vresult = _IngDedTemporales.MsgError;
                        }
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return vresult = "Conexión inválida";
                }
                // The commit is reached only after every item was deleted, so the whole list is
                // committed as one unit.
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return vresult;
            }
            catch (Exception ex)
            {
                // An exception partway through the list rolls back all deletes made so far in this
                // call.
                _Transaccion.RollBack();
                Metodos.Save_Msg(this, ex.Message, "IngDedTemporales_ListEliminar");
                return ex.Message;
            }
        }

        #endregion

        #endregion

        #region "IngresosTempoDist"

        #region "Metodos"

        /// <summary>
        /// Método Consulta IngresosTempoDist
        /// </summary>
        /// <param name="pConexion">Conexión</param>
        /// <param name="pEmpresa">Empresa</param>
        /// <param name="pArea">Area</param>
        /// <param name="pDepto">Departamento</param>
        /// <param name="pSeccion">Sección</param>
        /// <param name="poficina">Oficina</param>
        /// <param name="pEmpleado">Empleado</param>
        /// <param name="pIngreso">Ingreso</param>
        /// <param name="pTipo">Tipo</param>
        /// <returns>TRegIngresosTempoDist</returns>
        public TRegIngresosTempoDist IngresosTempoDist_Consulta(string pConexion, int pEmpresa, int pArea, int pDepto, int pSeccion, int poficina, int pEmpleado, int pIngreso, string pTipo)
        {
            // The result starts as a blank record, so the caller gets a non-null record on every
            // path and must check MsgError to tell failure from a hit.
            TRegIngresosTempoDist vresult = new TRegIngresosTempoDist();
            try
            {
                _IngresosTempoDist = new WELVAVEX.Planillas.TIngresosTempoDist(_Transaccion.Conexion);
                if (ValidarConexion(pConexion))
                {
                    // Cols receives the full eight-part key, from company through area,
                    // department, section, office, employee and income to type, before ListKey
                    // runs.
                    _IngresosTempoDist = new WELVAVEX.Planillas.TIngresosTempoDist(_Transaccion.Conexion);
                    _IngresosTempoDist.Cols.Empresa = pEmpresa;
                    _IngresosTempoDist.Cols.Area = pArea;
                    _IngresosTempoDist.Cols.Depto = pDepto;
                    _IngresosTempoDist.Cols.Seccion = pSeccion;
                    _IngresosTempoDist.Cols.oficina = poficina;
                    _IngresosTempoDist.Cols.Empleado = pEmpleado;
                    _IngresosTempoDist.Cols.Ingreso = pIngreso;
                    _IngresosTempoDist.Cols.Tipo = pTipo;
                    
                    // On a hit, vresult becomes the data object's Cols with the loaded values. On
                    // a miss, the blank record carries the data object's MsgError.
                    if (_IngresosTempoDist.ListKey())
                    {
                        vresult = _IngresosTempoDist.Cols;
                    }
                    else
                    {
                        vresult.MsgError = _IngresosTempoDist.MsgError;
                    }
                }
                else
                {
                    // A rejected connection string yields a new record whose MsgError holds the
                    // invalid-connection text.
                    TRegIngresosTempoDist vregIngDedDescuento = new TRegIngresosTempoDist();
                    vregIngDedDescuento.MsgError = "Conexión inválida";
                    vresult = vregIngDedDescuento;
                }
                // Close runs on the hit, miss and invalid-connection paths, but not when an
                // exception is caught.
                _Transaccion.Conexion.Close();
                return vresult;
            }
            catch (Exception ex)
            {
                // An exception yields a fresh record whose MsgError is the exception text, logged
                // under this method's tag.
                TRegIngresosTempoDist vregIngDedDescuento = new TRegIngresosTempoDist();
                vregIngDedDescuento.MsgError = ex.Message;
                vresult = vregIngDedDescuento;
                Metodos.Save_Msg(this, ex.Message, "IngresosTempoDist_Consulta ");
                return vresult;
            }
        }

        /// <summary>
        /// Método Lista IngresosTempoDist
        /// </summary>
        /// <param name="pConexion">Conexión</param>
        /// <param name="pParam">Parámetros</param>
        /// <returns>List<TRegIngresosTempoDist></returns>
        public List<TRegIngresosTempoDist> IngresosTempoDist_Listar(string pConexion, ParamFilter pParam)
        {
            // Failures come back in-band: the list then holds a single record with MsgError set,
            // so a count of one does not on its own mean one row was found.
            List<TRegIngresosTempoDist> vresult = new List<TRegIngresosTempoDist>();
            try
            {
                if (ValidarConexion(pConexion))
                {
                    _IngresosTempoDist = new WELVAVEX.Planillas.TIngresosTempoDist(_Transaccion.Conexion);
                    // Listar filters by pParam, and on success vresult is replaced by the data
                    // object's ColsList.
                    if (_IngresosTempoDist.Listar(pParam))
                    {
                        vresult = _IngresosTempoDist.ColsList;
                    }
                    else
                    {
                        // When Listar returns false, the data object's MsgError is wrapped in one
                        // record and returned as the only list entry.
                        TRegIngresosTempoDist vregIngDedDescuento = new TRegIngresosTempoDist();
                        vregIngDedDescuento.MsgError = _IngresosTempoDist.MsgError;
                        vresult.Add(vregIngDedDescuento);
                    }
                }
                else
                {
                    // A rejected connection string also comes back as a one-record list carrying
                    // the invalid-connection text.
                    TRegIngresosTempoDist vregIngDedDescuento = new TRegIngresosTempoDist();
                    vregIngDedDescuento.MsgError = "Conexión inválida";
                    vresult.Add(vregIngDedDescuento);
                }
                // No transaction is begun for this read; the connection is only closed.
                _Transaccion.Conexion.Close();
                return vresult;
            }
            catch (Exception ex)
            {
                // The exception path adds one error record to vresult as it stands and returns it
                // after logging.
                _Transaccion.RollBack();
                TRegIngresosTempoDist vregIngDedDescuento = new TRegIngresosTempoDist();
                vregIngDedDescuento.MsgError = ex.Message;
                vresult.Add(vregIngDedDescuento);
                Metodos.Save_Msg(this, ex.Message, "IngresosTempoDist_Listar ");
                return vresult;
            }
        }

        /// <summary>
        /// Método Lista IngresosTempoDist para Empleado
        /// </summary>
        /// <param name="pConexion">Conexión</param>
        /// <param name="pEmpresa">Empresa</param>
        /// <param name="pEmpleado">Empleado</param>
        /// <param name="pIngreso">Ingreso</param>
        /// <param name="pTipo">Tipo</param>
        /// <returns>List<TRegIngresosTempoDist></returns>
        public List<TRegIngresosTempoDist> IngresosTempoDist_ListarIngTempDistEmp(string pConexion, int pEmpresa, int pEmpleado, int pIngreso, string pTipo)
        {
            // Uses the same single-error-record convention as IngresosTempoDist_Listar, but the
            // filter is four fields set on Cols instead of a ParamFilter.
            List<TRegIngresosTempoDist> vresult = new List<TRegIngresosTempoDist>();
            try
            {
                if (ValidarConexion(pConexion))
                {
                    
                    _IngresosTempoDist = new WELVAVEX.Planillas.TIngresosTempoDist(_Transaccion.Conexion);
                    // Area, Depto, Seccion and oficina are left unset, so ListarIngTempDistEmp
                    // receives only company, employee, income and type.
                    _IngresosTempoDist.Cols.Empresa = pEmpresa;
                    _IngresosTempoDist.Cols.Empleado = pEmpleado;
                    _IngresosTempoDist.Cols.Ingreso = pIngreso;
                    _IngresosTempoDist.Cols.Tipo = pTipo;
                    // On success the rows in ColsList become the result; on failure MsgError is
                    // wrapped in a single record.
                    if (_IngresosTempoDist.ListarIngTempDistEmp())
                    {
                        vresult = _IngresosTempoDist.ColsList;
                    }
                    else
                    {
                        TRegIngresosTempoDist vregIngDedDescuento = new TRegIngresosTempoDist();
                        vregIngDedDescuento.MsgError = _IngresosTempoDist.MsgError;
                        vresult.Add(vregIngDedDescuento);
                    }
                }
                else
                {
                    TRegIngresosTempoDist vregIngDedDescuento = new TRegIngresosTempoDist();
                    vregIngDedDescuento.MsgError = "Conexión inválida";
                    vresult.Add(vregIngDedDescuento);
                }
                // The connection is closed on both the found and error-record paths, but not on
                // the exception path.
                _Transaccion.Conexion.Close();
                return vresult;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                TRegIngresosTempoDist vregIngDedDescuento = new TRegIngresosTempoDist();
                vregIngDedDescuento.MsgError = ex.Message;
                vresult.Add(vregIngDedDescuento);
                Metodos.Save_Msg(this, ex.Message, "IngresosTempoDist_ListarIngTempDistEmp ");
                return vresult;
            }
        }

        /// <summary>
        /// Método Guardar IngresosTempoDist
        /// </summary>
        /// <param name="pConexion">Conexión</param>
        /// <param name="pIngresosTempoDist">Registro IngresosTempoDist</param>
        /// <returns>string</returns>
        public string IngresosTempoDist_Guardar(string pConexion, TRegIngresosTempoDist pIngresosTempoDist)
        {
            // Inserts one distribution record in its own transaction. It returns an empty string
            // on success or the error text otherwise.
            try
            {
                _Transaccion.BeginTransaction();
                string vresult = "";
                
                if (ValidarConexion(pConexion))
                {
                    _IngresosTempoDist = new WELVAVEX.Planillas.TIngresosTempoDist(_Transaccion.Conexion);
                    // The caller's record becomes Cols, so Guardar saves exactly the fields the
                    // caller filled in.
                    _IngresosTempoDist.Cols = pIngresosTempoDist;
                    

                    //Guardar Ingreso
                    if (!_IngresosTempoDist.Guardar())
                    {
                        // A failed save is rolled back and the data object's MsgError is returned.
                        _Transaccion.RollBack();
                        return vresult = _IngresosTempoDist.MsgError;
                    }
                    // The result is reset to empty after a successful save. Unlike
                    // IngresosDeducciones_Guardar, no generated value is returned.
                    vresult = ""; 
                }
                else
                {
                    _Transaccion.RollBack();
                    return vresult = "Conexión inválida";
                }
                // The commit happens only after Guardar returned true.
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return vresult;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                Metodos.Save_Msg(this, ex.Message, "IngresosTempoDist_Guardar ");
                return ex.Message;
            }
        }

        /// <summary>
        /// Método Guardar IngresosTempoDist
        /// </summary>
        /// <param name="pConexion">Conexión</param>
        /// <param name="pIngresosTempDist">Lista de registros IngresosTempoDist</param>
        /// <param name="pEmpresa">Empresa</param>
        /// <param name="pEmpleado">Empleado</param>
        /// <param name="pIngreso">Ingreso</param>
        /// <param name="pTipo">Tipo</param>
        /// <returns>string</returns>
        public string IngresosTempoDist_ListGuardar(string pConexion, List<TRegIngresosTempoDist> pIngresosTempDist, int pEmpresa, int pEmpleado, int pIngreso, string pTipo)
        {
            // Replaces an employee's distribution rows for one income and type.
            // EliminarPorEmpleado runs first, then each list item is saved, all in one
            // transaction, so the replacement commits whole or rolls back whole.
            try
            {
                _Transaccion.BeginTransaction();
                string vresult = "";

                if (ValidarConexion(pConexion))
                {
                    _IngresosTempoDist = new WELVAVEX.Planillas.TIngresosTempoDist(_Transaccion.Conexion);
                    // The key given to EliminarPorEmpleado comes from the parameters, not from the
                    // list items. No check is made that the items carry the same company,
                    // employee, income and type.
                    _IngresosTempoDist.Cols.Empresa = pEmpresa;
                    _IngresosTempoDist.Cols.Ingreso = pIngreso;
                    _IngresosTempoDist.Cols.Tipo = pTipo;
                    _IngresosTempoDist.Cols.Empleado = pEmpleado;
                    


                    // The removal runs before any save. If it fails, its MsgError is returned and
                    // no item is saved.
                    if (!_IngresosTempoDist.EliminarPorEmpleado())
                    {
                        _Transaccion.RollBack();
                        return vresult = _IngresosTempoDist.MsgError;
                    }


                    // An empty list still commits the removal. With items A and B where B fails,
                    // RollBack undoes both the removal and A's save.
                    foreach (var ing in pIngresosTempDist)
                    {
                        //Guardar Ingreso
                        _IngresosTempoDist.Cols = ing;
                        // Each item replaces Cols before Guardar, so the values written come from
                        // the item, not from the parameters set above.
                        if (!_IngresosTempoDist.Guardar())
                        {
                            _Transaccion.RollBack();
                            return vresult = _IngresosTempoDist.MsgError;
                        }
                        
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return vresult = "Conexión inválida";
                }
                // The commit is reached only after the removal and every save succeeded.
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return vresult;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                // The exception is logged under the tag IngDedTemporales_ListGuardar, so a log
                // search for this method must use that tag.
                Metodos.Save_Msg(this, ex.Message, "IngDedTemporales_ListGuardar");
                return ex.Message;
            }
        }

        /// <summary>
        /// Método Modificar IngresosTempoDist
        /// </summary>
        /// <param name="pConexion">Conexión</param>
        /// <param name="pIngresosTempoDist">Registro IngresosTempoDist</param>
        /// <returns>string</returns>
        public string IngresosTempoDist_Modificar(string pConexion, TRegIngresosTempoDist pIngresosTempoDist)
        {
            // Updates one distribution record from the caller's record, with the same transaction
            // order and result rules as IngDedTemporales_Modificar.
            try
            {
                _Transaccion.BeginTransaction();
                string vresult = "";
                if (ValidarConexion(pConexion))
                {
                    _IngresosTempoDist = new WELVAVEX.Planillas.TIngresosTempoDist(_Transaccion.Conexion);
                    _IngresosTempoDist.Cols = pIngresosTempoDist;
                    if (!_IngresosTempoDist.Modificar())
                    {
                        // A failed update is rolled back and the data object's MsgError is
                        // returned.
                        _Transaccion.RollBack();
                        return vresult = _IngresosTempoDist.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return vresult = "Conexión inválida";
                }
                // The commit and close run only after Modificar returned true.
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return vresult;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                Metodos.Save_Msg(this, ex.Message, "IngresosTempoDist_Modificar ");
                return ex.Message;
            }
        }

        /// <summary>
        /// Método Eliminar IngresosTempoDist
        /// </summary>
        /// <param name="pConexion">Conexión</param>
        /// <param name="pEmpresa">Empresa</param>
        /// <param name="pArea">Area</param>
        /// <param name="pDepto">Departamento</param>
        /// <param name="pSeccion">Sección</param>
        /// <param name="poficina">Oficina</param>
        /// <param name="pEmpleado">Empleado</param>
        /// <param name="pIngreso">Ingreso</param>
        /// <param name="pTipo">Tipo</param>
        /// <returns>string the result of operations</returns>
        public string IngresosTempoDist_Eliminar(string pConexion, int pEmpresa, int pArea, int pDepto, int pSeccion, int poficina, int pEmpleado, int pIngreso, string pTipo)
        {
            // Deletes one distribution record identified by the same eight fields that
            // IngresosTempoDist_Consulta reads, inside its own transaction.
            try
            {
                _Transaccion.BeginTransaction();
                string vresult = "";
                if (ValidarConexion(pConexion))
                {
                    _IngresosTempoDist = new WELVAVEX.Planillas.TIngresosTempoDist(_Transaccion.Conexion);
                    // All eight key fields are set here, unlike the four that ListGuardar sets
                    // before EliminarPorEmpleado.
                    _IngresosTempoDist.Cols.Empresa = pEmpresa;
                    _IngresosTempoDist.Cols.Area = pArea;
                    _IngresosTempoDist.Cols.Depto = pDepto;
                    _IngresosTempoDist.Cols.Seccion = pSeccion;
                    _IngresosTempoDist.Cols.oficina = poficina;
                    _IngresosTempoDist.Cols.Empleado = pEmpleado;
                    _IngresosTempoDist.Cols.Ingreso = pIngreso;
                    _IngresosTempoDist.Cols.Tipo = pTipo;

                    if (!_IngresosTempoDist.Eliminar())
                    {
                        // A failed delete is rolled back and the data object's MsgError is
                        // returned.
                        _Transaccion.RollBack();
                        return vresult = _IngresosTempoDist.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return vresult = "Conexión inválida";
                }
                // The commit happens only after Eliminar returned true.
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return vresult;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                Metodos.Save_Msg(this, ex.Message, "IngresosTempoDist_Eliminar ");
                return ex.Message;
            }
        }

        #endregion
        #endregion

        #region "IngresosDeducciones"

        #region "Metodos"

        /// <summary>
        /// Método Consulta IngresosDeducciones
        /// </summary>
        /// <param name="pConexion">Conexión</param>
        /// <param name="pEmpresa">Empresa</param>
        /// <param name="pId">id</param>
        /// <param name="pTipo">Tipo</param>
        /// <returns>TRegIngresosDeducciones</returns>
        public TRegIngresosDeducciones IngresosDeducciones_Consulta(string pConexion, int pEmpresa, int pId, string pTipo)
        {
            // A non-null record is returned on every path; MsgError marks the invalid-connection
            // and exception cases.
            TRegIngresosDeducciones vresult = new TRegIngresosDeducciones();
            try
            {
                _IngresosDeducciones = new WELVAVEX.Planillas.TIngresosDeducciones(_Transaccion.Conexion);
                if (ValidarConexion(pConexion))
                {
                    _IngresosDeducciones = new WELVAVEX.Planillas.TIngresosDeducciones(_Transaccion.Conexion);
                    // Company, id and type form the key that ListKey reads.
                    _IngresosDeducciones.Cols.Empresa = pEmpresa;
                    _IngresosDeducciones.Cols.Id = pId;
                    _IngresosDeducciones.Cols.Tipo = pTipo;

                    // When ListKey returns false, the blank record is returned without MsgError.
                    // MsgError alone therefore does not reveal a miss; the key fields of the
                    // result have to be checked.
                    if (_IngresosDeducciones.ListKey())
                    {
                        vresult = _IngresosDeducciones.Cols;
                    }

                }
                else
                {
                    TRegIngresosDeducciones vregIngresosDeducciones = new TRegIngresosDeducciones();
                    vregIngresosDeducciones.MsgError = "Conexión inválida";
                    vresult = vregIngresosDeducciones;
                }
                // Close runs on the hit, miss and invalid-connection paths, but not on the
                // exception path.
                _Transaccion.Conexion.Close();
                return vresult;
            }
            catch (Exception ex)
            {
                // An exception yields a fresh record carrying the exception text, logged under
                // this method's tag.
                TRegIngresosDeducciones vregIngresosDeducciones = new TRegIngresosDeducciones();
                vregIngresosDeducciones.MsgError = ex.Message;
                vresult = vregIngresosDeducciones;
                Metodos.Save_Msg(this, ex.Message, "IngresosDeducciones_Consulta ");
                return vresult;
            }
        }

        /// <summary>
        /// Método Lista IngresosDeducciones
        /// </summary>
        /// <param name="pConexion">Conexión</param>
        /// <param name="pParam">Parámetros</param>
        /// <returns>List<TRegIngresosDeducciones></returns>
        public List<TRegIngresosDeducciones> IngresosDeducciones_Listar(string pConexion, ParamFilter pParam)
        {
            // Uses the single-error-record convention: on failure the list holds one record whose
            // MsgError is set.
            List<TRegIngresosDeducciones> vresult = new List<TRegIngresosDeducciones>();
            try
            {
                if (ValidarConexion(pConexion))
                {
                    _IngresosDeducciones = new WELVAVEX.Planillas.TIngresosDeducciones(_Transaccion.Conexion);
                    // Listar filters by pParam; on success the rows in ColsList become the result.
                    if (_IngresosDeducciones.Listar(pParam))
                    {
                        vresult = _IngresosDeducciones.ColsList;
                    }
                    else
                    {
                        TRegIngresosDeducciones vregIngresosDeducciones = new TRegIngresosDeducciones();
                        vregIngresosDeducciones.MsgError = _IngresosDeducciones.MsgError;
                        vresult.Add(vregIngresosDeducciones);
                    }
                }
                else
                {
                    TRegIngresosDeducciones vregIngresosDeducciones = new TRegIngresosDeducciones();
                    vregIngresosDeducciones.MsgError = "Conexión inválida";
                    vresult.Add(vregIngresosDeducciones);
                }
                // No transaction is begun for this read; the connection is only closed.
                _Transaccion.Conexion.Close();
                return vresult;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                TRegIngresosDeducciones vregIngresosDeducciones = new TRegIngresosDeducciones();
                vregIngresosDeducciones.MsgError = ex.Message;
                vresult.Add(vregIngresosDeducciones);
                Metodos.Save_Msg(this, ex.Message, "IngresosDeducciones_Listar ");
                return vresult;
            }
        }

        /// <summary>
        /// Método Guardar IngresosDeducciones
        /// </summary>
        /// <param name="pConexion">Conexión</param>
        /// <param name="pIngresosDeducciones">Registro IngresosDeducciones</param>
        /// <returns>string</returns>
        public string IngresosDeducciones_Guardar(string pConexion, TRegIngresosDeducciones pIngresosDeducciones)
        {
            // Saves one catalogue entry in its own transaction. On success it returns the entry's
            // Id as text instead of an empty string.
            try
            {
                _Transaccion.BeginTransaction();
                string vresult = "";
                if (ValidarConexion(pConexion))
                {
                    _IngresosDeducciones = new WELVAVEX.Planillas.TIngresosDeducciones(_Transaccion.Conexion);
                    // The caller's record becomes Cols, so Guardar works from the values the
                    // caller filled in.
                    _IngresosDeducciones.Cols = pIngresosDeducciones;
                    if (!_IngresosDeducciones.Guardar())
                    {
                        _Transaccion.RollBack();
                        return vresult = _IngresosDeducciones.MsgError;
                    }
                    // Id is read from Cols after Guardar, so the result is whatever Id the data
                    // object holds once the save returned true; an Id of 42 comes back as "42".
                    // Error messages are strings too, so a caller must parse the result to tell
                    // the two apart.
                    vresult = _IngresosDeducciones.Cols.Id.ToString(); 
                }
                else
                {
                    _Transaccion.RollBack();
                    return vresult = "Conexión inválida";
                }
                // The commit is reached only after Guardar succeeded and the Id was captured.
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return vresult;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                Metodos.Save_Msg(this, ex.Message, "IngresosDeducciones_Guardar ");
                return ex.Message;
            }
        }

        /// <summary>
        /// Método Modificar IngresosDeducciones
        /// </summary>
        /// <param name="pConexion">Conexión</param>
        /// <param name="pIngresosDeducciones">Registro IngresosDeducciones</param>
        /// <returns>string</returns>
        public string IngresosDeducciones_Modificar(string pConexion, TRegIngresosDeducciones pIngresosDeducciones)
        {
            // Updates one catalogue entry from the caller's record, with the same transaction
            // order and empty-string-on-success result as IngDedTemporales_Modificar.
            try
            {
                _Transaccion.BeginTransaction();
                string vresult = "";
                if (ValidarConexion(pConexion))
                {
                    _IngresosDeducciones = new WELVAVEX.Planillas.TIngresosDeducciones(_Transaccion.Conexion);
                    _IngresosDeducciones.Cols = pIngresosDeducciones;
                    if (!_IngresosDeducciones.Modificar())
                    {
                        // A failed update is rolled back and the data object's MsgError is
                        // returned.
                        _Transaccion.RollBack();
                        return vresult = _IngresosDeducciones.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return vresult = "Conexión inválida";
                }
                // The commit and close run only after Modificar returned true.
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return vresult;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                Metodos.Save_Msg(this, ex.Message, "IngresosDeducciones_Modificar ");
                return ex.Message;
            }
        }

        /// <summary>
        /// Método IngresosDeducciones_ExculidoCSr
        /// </summary>
        /// <param name="pConexion">Conexión</param>
        /// <param name="pIngresosDeducciones">Registro IngresosDeducciones</param>
        /// <returns>string</returns>
        public string IngresosDeducciones_ExculidoCSr(string pConexion, TRegIngresosDeducciones pIngresosDeducciones)
        {
            // Runs Modificar_ExculidoCS on the caller's record in its own transaction. It is wired
            // like IngresosDeducciones_Modificar and differs only in the data-layer call.
            try
            {
                _Transaccion.BeginTransaction();
                string vresult = "";
                if (ValidarConexion(pConexion))
                {
                    _IngresosDeducciones = new WELVAVEX.Planillas.TIngresosDeducciones(_Transaccion.Conexion);
                    _IngresosDeducciones.Cols = pIngresosDeducciones;
                    // Only Modificar_ExculidoCS is called here, not Modificar, so what it writes
                    // is whatever that data-layer method updates.
                    if (!_IngresosDeducciones.Modificar_ExculidoCS())
                    {
                        _Transaccion.RollBack();
                        return vresult = _IngresosDeducciones.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return vresult = "Conexión inválida";
                }
                // The commit happens only after Modificar_ExculidoCS returned true.
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return vresult;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                Metodos.Save_Msg(this, ex.Message, "IngresosDeducciones_ExculidoCSr ");
                return ex.Message;
            }
        }

        /// <summary>
        /// Método Eliminar IngresosDeducciones
        /// </summary>
        /// <param name="pConexion">Conexión</param>
        /// <param name="pEmpresa">Empresa</param>
        /// <param name="pId">id</param>
        /// <param name="pTipo">Tipo</param>
        /// <returns>string the result of operations</returns>
        public string IngresosDeducciones_Eliminar(string pConexion, int pEmpresa, int pId, string pTipo)
        {
            // Deletes one catalogue entry by company, id and type, the same key that
            // IngresosDeducciones_Consulta reads.
            try
            {
                _Transaccion.BeginTransaction();
                string vresult = "";
                if (ValidarConexion(pConexion))
                {
                    _IngresosDeducciones = new WELVAVEX.Planillas.TIngresosDeducciones(_Transaccion.Conexion);
                    _IngresosDeducciones.Cols.Empresa = pEmpresa;
                    _IngresosDeducciones.Cols.Id = pId;
                    _IngresosDeducciones.Cols.Tipo = pTipo;
                    
                    
                    // A failed delete is rolled back and the data object's MsgError is returned.
                    if (!_IngresosDeducciones.Eliminar())
                    {
                        _Transaccion.RollBack();
                        return vresult = _IngresosDeducciones.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return vresult = "Conexión inválida";
                }
                // The commit happens only after Eliminar returned true; the empty vresult signals
                // success.
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return vresult;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                Metodos.Save_Msg(this, ex.Message, "IngresosDeducciones_Eliminar ");
                return ex.Message;
            }
        }

        /// <summary>
        /// Método Obtiene los Ingresos y Deducciones definidos para el cálculo de Vacaciones, Aguinaldo y Salario Catorce
        /// </summary>
        /// <param name="pConexion">Conexión</param>
        /// <param name="pParam">Parámetros</param>
        /// <returns>List<TRegIngresosDeducciones></returns>
        public List<TRegIngresosDeducciones> IngresosDeduccionesSalario_Consultar(string pConexion, ParamFilter pParam)
        {
            // Uses the same single-error-record convention as IngresosDeducciones_Listar; only the
            // data-layer call differs.
            List<TRegIngresosDeducciones> vresult = new List<TRegIngresosDeducciones>();
            try
            {
                if (ValidarConexion(pConexion))
                {
                    _IngresosDeducciones = new WELVAVEX.Planillas.TIngresosDeducciones(_Transaccion.Conexion);
                    // IngresosDeduccionesConsulta takes the filter and, when it returns true,
                    // leaves its rows in ColsList.
                    if (_IngresosDeducciones.IngresosDeduccionesConsulta(pParam))
                    {
                        vresult = _IngresosDeducciones.ColsList;
                    }
                    else
                    {
                        TRegIngresosDeducciones vregIngresosDeducciones = new TRegIngresosDeducciones();
                        vregIngresosDeducciones.MsgError = _IngresosDeducciones.MsgError;
                        vresult.Add(vregIngresosDeducciones);
                    }
                }
                else
                {
                    TRegIngresosDeducciones vregIngresosDeducciones = new TRegIngresosDeducciones();
                    vregIngresosDeducciones.MsgError = "Conexión inválida";
                    vresult.Add(vregIngresosDeducciones);
                }
                // No transaction is begun for this read; the connection is only closed.
                _Transaccion.Conexion.Close();
                return vresult;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                TRegIngresosDeducciones vregIngresosDeducciones = new TRegIngresosDeducciones();
                vregIngresosDeducciones.MsgError = ex.Message;
                vresult.Add(vregIngresosDeducciones);
                Metodos.Save_Msg(this, ex.Message, "IngresosDeduccionesSalario_Consultar");
                return vresult;
            }
        }

        #endregion

        #endregion

        #region "TipoJornadaConst"

        #region "Metodos"

        /// <summary>
        /// Método Consulta JornadaConst
        /// </summary>
        /// <param name="pValor">Valor</param>
        /// <returns>TRegJornadaConst</returns>
        public TRegJornadaConst JornadaConst_Consulta(string pValor)
        {
            // Work-day constants are read without a connection string: TJornadaConst is built with
            // no connection, ValidarConexion is not called and nothing is closed.
            TRegJornadaConst vresult = new TRegJornadaConst();
            try
            {
                _JornadaConst = new WELVAVEX.Planillas.TJornadaConst();
                // Valor is the only field set before ListKey, so it alone selects the constant.
                _JornadaConst.Cols.Valor = pValor;
                // On a hit the data object's Cols is returned. On a miss the blank record carries
                // the data object's MsgError.
                if (_JornadaConst.ListKey())
                {
                    vresult = _JornadaConst.Cols;
                }
                else
                {
                    vresult.MsgError = _JornadaConst.MsgError;
                }
                return vresult;
            }
            catch (Exception ex)
            {
                // An exception yields a fresh record carrying the exception text, logged under the
                // tag TipoJornadaConst_Consulta.
                TRegJornadaConst vregIngDedTipoJor = new TRegJornadaConst();
                vregIngDedTipoJor.MsgError = ex.Message;
                vresult = vregIngDedTipoJor;
                Metodos.Save_Msg(this, ex.Message, "TipoJornadaConst_Consulta ");
                return vresult;
            }
        }

        /// <summary>
        /// Método Lista JornadaConst
        /// </summary>
        /// <returns>List<TRegJornadaConst></returns>
        public List<TRegJornadaConst> JornadaConst_Listar()
        {
            // Takes no filter and lists every constant TJornadaConst returns. Failures come back
            // as a one-record list carrying MsgError.
            List<TRegJornadaConst> vresult = new List<TRegJornadaConst>();
            try
            {
                _JornadaConst = new WELVAVEX.Planillas.TJornadaConst();
                // Listar is called with no arguments; on success the rows in ColsList become the
                // result.
                if (_JornadaConst.Listar())
                {
                    vresult = _JornadaConst.ColsList;
                }
                else
                {
                    TRegJornadaConst vregIngDedTipoJor = new TRegJornadaConst();
                    vregIngDedTipoJor.MsgError = _JornadaConst.MsgError;
                    vresult.Add(vregIngDedTipoJor);
                }
                return vresult;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                TRegJornadaConst vregIngDedTipoJor = new TRegJornadaConst();
                vregIngDedTipoJor.MsgError = ex.Message;
                vresult.Add(vregIngDedTipoJor);
                Metodos.Save_Msg(this, ex.Message, "JornadaConst_Listar ");
                return vresult;
            }
        }

        #endregion

        #endregion

        #region "Libro de Salarios"

        /// <summary>
        /// Retorna el libro de salarios de un empleado
        /// </summary>
        /// <param name="pConexion">conexion</param>
        /// <param name="pEmpresa">Empresa</param>
        /// <param name="pEmpleado">empleado</param>
        /// <returns>Lista del libro de salarios</returns>
        public List<TRegLibroSalario> Consulta_LibroSalarios(string pConexion, int pEmpresa, int pEmpleado)
        {
            // These lookups have no try/catch, so data-layer exceptions reach the caller. A
            // rejected connection string returns null instead of an error record.
            if (ValidarConexion(pConexion))
            {
                List<TRegLibroSalario> vresult = new List<TRegLibroSalario>();
                // The data object is a local variable, not a shared field, and the connection is
                // not closed by this method.
                WELVAVEX.Planillas.TLibroSalarios vLibroSalario = new WELVAVEX.Planillas.TLibroSalarios(_Transaccion.Conexion);
                // Both branches return vLibroSalario.Lista, so a false result from
                // getLibroSalarios is returned the same way as a success.
                if (vLibroSalario.getLibroSalarios(pEmpresa, pEmpleado))
                    vresult = vLibroSalario.Lista;
                else
                    vresult = vLibroSalario.Lista;
                return vresult;
            }
            else
            {
                // Null is the only signal of a rejected connection string here; callers must check
                // for it before using the list.
                return null;
            }
        }

        /// <summary>
        /// Método Consulta Detalle Accion
        /// </summary>
        /// <param name="pConexion">Conexión</param>
        /// <param name="pEmpresa">Empresa</param>
        /// <param name="pEmpleado">Empleado</param>
        /// <param name="pVersion">Versión</param>
        /// <param name="pTipo">Tipo</param>
        /// <param name="pNumero">Número</param>
        /// <returns>TRegDetalleAccion</returns>
        public TRegDetalleAccion Consulta_DetalleAccion(string pConexion, int pEmpresa, int pEmpleado, string pVersion, string pTipo, int pNumero)
        {
            // Returns null on a rejected connection string; otherwise it returns colsDetalle
            // whether or not getDetalleAccion succeeded.
            if (ValidarConexion(pConexion))
            {
                TRegDetalleAccion vresult = new TRegDetalleAccion();
                WELVAVEX.Planillas.TDetalleAccion vDetalleAccion = new WELVAVEX.Planillas.TDetalleAccion(_Transaccion.Conexion);
                // Arguments go to getDetalleAccion in the order company, employee, number, type,
                // version, which differs from this method's own parameter order.
                if (vDetalleAccion.getDetalleAccion(pEmpresa, pEmpleado, pNumero, pTipo, pVersion))
                    vresult = vDetalleAccion.colsDetalle;
                else
                    vresult = vDetalleAccion.colsDetalle;
                return vresult;
            }
            else
            {
                return null;
            }
        }

        /// <summary>
        /// TRegistro que contiene las incapacidades de un año y mes, en base a la columna inicio detalle accion
        /// </summary>
        /// <param name="pConexion">conexion</param>
        /// <param name="pEmpresa">empresa</param>
        /// <param name="pAnio">año</param>
        /// <param name="pMes">mes</param>
        /// <returns>Lista de incapacidades dentro de esta consulta</returns>
        public List<TRegDetalleAccion> Consulta_IncapacidadPorAnioyMes(string pConexion, int pEmpresa, int pAnio, int pMes)
        {
            // A false result from getIncapacidadPorAnioyMes becomes a new empty list, so an empty
            // list covers both no rows and a failed query, while null means only a rejected
            // connection string.
            if (ValidarConexion(pConexion))
            {
                List<TRegDetalleAccion> vresult = new List<TRegDetalleAccion>();
                WELVAVEX.Planillas.TDetalleAccion vDetalleAccion = new WELVAVEX.Planillas.TDetalleAccion(_Transaccion.Conexion);
                // On success the rows come from colsList, not colsDetalle.
                if (vDetalleAccion.getIncapacidadPorAnioyMes(pEmpresa, pAnio, pMes))
                    vresult = vDetalleAccion.colsList;
                else
                    vresult = new List<TRegDetalleAccion>();
                return vresult;
            }
            else
            {
                return null;
            }
        }

        /// <summary>
        /// Método Consulta Permisos por año y mes
        /// </summary>
        /// <param name="pConexion">Conexión</param>
        /// <param name="pEmpresa">Empresa</param>
        /// <param name="Estado">Estado</param>
        /// <param name="Tipo">Tipo</param>
        /// <param name="pAnio">año</param>
        /// <param name="pMes">mes</param>
        /// <returns>Lista de TRegDetalleAccion</returns>
        public List<TRegDetalleAccion> Consulta_PermisosPorAnioyMes(string pConexion, int pEmpresa, char Estado, string Tipo, int pAnio, int pMes)
        {
            // Returns permits for one company, state, type, year and month. Null means a rejected
            // connection string, and an empty list means no rows or a failed query.
            if (ValidarConexion(pConexion))
            {
                List<TRegDetalleAccion> vresult = new List<TRegDetalleAccion>();
                WELVAVEX.Planillas.TDetalleAccion vDetalleAccion = new WELVAVEX.Planillas.TDetalleAccion(_Transaccion.Conexion);
                // getDetallePermisoPorAnioyMes receives the month before the year, the reverse of
                // this method's parameter order.
                if (vDetalleAccion.getDetallePermisoPorAnioyMes(pEmpresa, Estado, Tipo, pMes, pAnio))
                    vresult = vDetalleAccion.colsList;
                else
                    vresult = new List<TRegDetalleAccion>();
                return vresult;
            }
            else
            {
                return null;
            }
        }

        /// <summary>
        /// Método Consulta Detalle Accion de cese
        /// </summary>
        /// <param name="pConexion">Conexión</param>
        /// <param name="pEmpresa">Empresa</param>
        /// <param name="pEmpleado">Empleado</param>
        /// <param name="pTipo">Tipo</param>
        /// <returns>TRegDetalleAccion</returns>
        public TRegDetalleAccion Consulta_DetalleAccionCese(string pConexion, int pEmpresa, int pEmpleado, string pTipo)
        {
            // Returns the blank record when getDetalleCese reports false, colsDetalle when it
            // reports true, and null on a rejected connection string.
            if (ValidarConexion(pConexion))
            {
                TRegDetalleAccion vresult = new TRegDetalleAccion();
                WELVAVEX.Planillas.TDetalleAccion vDetalleAccion = new WELVAVEX.Planillas.TDetalleAccion(_Transaccion.Conexion);
                if (vDetalleAccion.getDetalleCese(pEmpresa, pEmpleado, pTipo))
                {
                    vresult = vDetalleAccion.colsDetalle;
                }
                return vresult;
            }
            else
            {
                return null;
            }
        }
        /// <summary>
        /// Reads one salary-book row by company, employee, year and month. A miss returns a blank
        /// record without MsgError, while a rejected connection string or an exception sets
        /// MsgError.
        /// </summary>
        public TRegLibroSalario LibroSalarios_Consulta(string pConexion, int pEmpresa, int pEmpleado, int pAno, int pMes)
        {
            TRegLibroSalario vresult = new TRegLibroSalario();
            try
            {
                _LibroSalarios = new WELVAVEX.Planillas.TLibroSalarios(_Transaccion.Conexion);
                if (ValidarConexion(pConexion))
                {
                    _LibroSalarios = new WELVAVEX.Planillas.TLibroSalarios(_Transaccion.Conexion);
                    // The key is written into cols, the lowercase member TLibroSalarios exposes,
                    // before ListKey runs.
                    _LibroSalarios.cols.Empresa = pEmpresa;
                    _LibroSalarios.cols.Empleado = pEmpleado;
                    _LibroSalarios.cols.Anno = pAno;
                    _LibroSalarios.cols.Mes = pMes;

                    // Only a hit replaces the blank record; a false ListKey leaves vresult without
                    // any MsgError.
                    if (_LibroSalarios.ListKey())
                    {
                        vresult = _LibroSalarios.cols;
                    }
                }
                else
                {
                    TRegLibroSalario vregLibroSalario = new TRegLibroSalario();
                    vregLibroSalario.MsgError = "Conexión inválida";
                    vresult = vregLibroSalario;
                }
                // Close runs on the hit, miss and invalid-connection paths, but not on the
                // exception path.
                _Transaccion.Conexion.Close();
                return vresult;
            }
            catch (Exception ex)
            {
                // An exception yields a fresh record carrying the exception text, logged under
                // this method's tag.
                TRegLibroSalario vregLibroSalario = new TRegLibroSalario();
                vregLibroSalario.MsgError = ex.Message;
                vresult = vregLibroSalario;
                Metodos.Save_Msg(this, ex.Message, "LibroSalarios_Consulta ");
                return vresult;
            }
        }
        #endregion
    }
}
