/*
 * Provides business operations for disability types (TipoIncapacidad) and employee transfers
 * (Traslado): listing, lookup by key, modify, save, delete, and a full transfer save. Each method
 * checks the connection string with ValidarConexion. It then creates a new data-access object on
 * _Transaccion.Conexion and keeps it in a shared field such as _TipoIncapacidad or _Traslado, so a
 * later call on the same instance replaces the object an earlier call left there. Read methods
 * report failure as a record, or a one-record list, whose MsgError is filled in. Write methods
 * open a transaction first and return an empty string on success or an error text otherwise.
 * Commit and Close run only after every step succeeds, any failure rolls back, and exceptions are
 * logged through Save_Msg with their message returned.
 */
using WELVAVEX.Bancos;
using WELVAVEX.AccesoTablas;
using WELVAVEX.ActivosFijos;
using WELVAVEX.Contabilidad;
using WELVAVEX.CuentasPorCobrar;
using WELVAVEX.CuentasPorPagar;
using WELVAVEX.Generales;
using WELVAVEX.Operacion;
using Welvavex.Parametros;
using WELVAVEX.Planillas;
using WELVAVEX.RH;
using WELVAVEX.Reportes;
using System;
using System.Collections.Generic;
using WELVAVEX.Seguridad;

namespace WELVAVEX.ControlBusiness
{
    public partial class TRH: TControlBusiness
    {
        //------------------------------------------
        // Métodos para el manejo de TipoIncapacidad
        //------------------------------------------

        #region TipoIncapacidad
        /// <summary>
        /// Consulta lista de TipoIncapacidad
        /// </summary>
        /// <param name="pConexion">Parametros de la Conexion</param>
        /// <param name="pParam">Parametros de busqueda</param>
        /// <returns>Codigo de error y valores de retorno</returns>
        public List<TRegTipoIncapacidad> TipoIncapacidad_Lista(string pConexion, ParamFilter pParam)
        {
            // The list starts empty. Every branch except a failed listing replaces it entirely,
            // and a failed listing adds one error record to it.
            List<TRegTipoIncapacidad> Lista = new List<TRegTipoIncapacidad>();
            try
            {
                // The data object is created before the connection is checked. No transaction is
                // opened for reads, so the listing runs directly on the shared connection.
                _TipoIncapacidad = new TTipoIncapacidad(_Transaccion.Conexion);
                if (ValidarConexion(pConexion))
                {
                    // On success the result is the data object's ColsList as it stands. On failure
                    // it is a single record carrying the data layer's MsgError, so callers must
                    // check MsgError on the first element and cannot use an empty list to detect
                    // an error.
                    if (_TipoIncapacidad.Listar(pParam))
                    {
                        Lista = _TipoIncapacidad.ColsList;
                    }
                    else
                    {
                        var reg = new TRegTipoIncapacidad();
                        reg.MsgError = _TipoIncapacidad.MsgError; ;
                        Lista.Add(reg);
                    }
                }
                else
                {
                    // An invalid connection gives a one-element list whose only meaningful field
                    // is this fixed message.
                    var reg = new TRegTipoIncapacidad();
                    reg.MsgError = "Conexión inválida";
                    Lista = new List<TRegTipoIncapacidad>() { reg };
                }
                // The connection is closed only on this normal path. The catch block below returns
                // without calling Close.
                _Transaccion.Conexion.Close();
                return Lista;
            }
            catch (Exception ex)
            {
                // The exception is turned into the same one-record shape as the other failures, so
                // callers handle every error the same way. The message is also logged with the
                // method name as context.
                var reg = new TRegTipoIncapacidad();
                reg.MsgError = ex.Message;
                Lista = new List<TRegTipoIncapacidad>() { reg };
                WELVAVEX.Mensajes.Metodos.Save_Msg(this, ex.Message, "TipoIncapacidad_Lista");
                return Lista;
            }
        }

        /// <summary>
        /// Modificar tipo de incapacidad.
        /// </summary>
        /// <param name="pConexion">Parametros de la Conexion</param>
        /// <param name="pTipoIncapacidad">Datos del TipoIncapacidad</param>
        /// <returns>Codigo de error</returns>
        public string TipoIncapacidad_Modificar(string pConexion, TRegTipoIncapacidad pTipoIncapacidad)
        {
            try
            {
                // The transaction begins before the connection is validated. For that reason the
                // invalid-connection branch below must roll it back as well.
                _Transaccion.BeginTransaction();
                // An empty MsgError means success. It stays empty unless a step fails, in which
                // case it is assigned and returned at the same time.
                string MsgError = "";
                if (ValidarConexion(pConexion))
                {
                    _TipoIncapacidad = new TTipoIncapacidad(_Transaccion.Conexion);
                    // The caller's record becomes the data object's Cols, so Modificar writes
                    // exactly the values the caller supplied.
                    _TipoIncapacidad.Cols = pTipoIncapacidad;
                    // On failure the transaction is rolled back and the data layer's message is
                    // returned. Commit and Close are skipped on this path.
                    if (!_TipoIncapacidad.Modificar())
                    {
                        _Transaccion.RollBack();
                        return MsgError = _TipoIncapacidad.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return MsgError = "Conexión inválida";
                }
                // Reached only when Modificar returned true. The commit must come before Close so
                // that the change is kept.
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return MsgError;
            }
            catch (Exception ex)
            {
                // This rollback also runs when the exception came from BeginTransaction,
                // ValidarConexion or Commit itself. The raw exception message is returned in place
                // of a data-layer message.
                _Transaccion.RollBack();
                WELVAVEX.Mensajes.Metodos.Save_Msg(this, ex.Message, "TipoIncapacidad_Modificar ");
                return ex.Message;
            }
        }

        /// <summary>
        /// Guardar tipo de incapacidad.
        /// </summary>
        /// <param name="pConexion"></param>
        /// <param name="pTipoIncapacidad"></param>
        /// <returns></returns>
        public string TipoIncapacidad_Guardar(string pConexion, TRegTipoIncapacidad pTipoIncapacidad)
        {
            try
            {
                // As in the modify method, the transaction is opened first, and every early return
                // below rolls it back.
                _Transaccion.BeginTransaction();
                string MsgError = "";
                if (ValidarConexion(pConexion))
                {
                    _TipoIncapacidad = new TTipoIncapacidad(_Transaccion.Conexion);
                    _TipoIncapacidad.Cols = pTipoIncapacidad;
                    // A false result from Guardar ends the method with the data layer's message.
                    // Nothing is committed.
                    if (!_TipoIncapacidad.Guardar())
                    {
                        _Transaccion.RollBack();
                        return MsgError = _TipoIncapacidad.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return MsgError = "Conexión inválida";
                }
                // Commit happens only after a successful Guardar, followed by closing the
                // connection.
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return MsgError;
            }
            catch (Exception ex)
            {
                // Exceptions are rolled back, logged under this method's name and returned as
                // text.
                _Transaccion.RollBack();
                WELVAVEX.Mensajes.Metodos.Save_Msg(this, ex.Message, "TipoIncapacidad_Guardar");
                return ex.Message;
            }
        }

        /// <summary>
        /// Eliminar tipo de incapacidad.
        /// </summary>
        /// <param name="pConexion"></param>
        /// <param name="pId"></param>
        /// <returns></returns>
        public string TipoIncapacidad_Eliminar(string pConexion, int pId)
        {
            try
            {
                // Delete follows the same begin, validate, act, then commit-or-rollback sequence
                // as the other write methods.
                _Transaccion.BeginTransaction();
                string MsgError = "";
                if (ValidarConexion(pConexion))
                {
                    _TipoIncapacidad = new TTipoIncapacidad(_Transaccion.Conexion);
                    // Only id is set, on the Cols of a freshly created object. The delete is
                    // therefore driven solely by the identifier the caller passes.
                    _TipoIncapacidad.Cols.id = pId;
                    // A false result from Eliminar rolls back and returns the data layer's
                    // message.
                    if (!_TipoIncapacidad.Eliminar())
                    {
                        _Transaccion.RollBack();
                        return MsgError = _TipoIncapacidad.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return MsgError = "Conexión inválida";
                }
                // Reached only when the delete succeeded.
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return MsgError;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                WELVAVEX.Mensajes.Metodos.Save_Msg(this, ex.Message, "TipoIncapacidad_Eliminar ");
                return ex.Message;
            }
        }
        #endregion

        //------------------------------------------
        // Métodos para el manejo de TRAslados
        //------------------------------------------

        #region Traslados

        /// <summary>
        /// Consulta el detalle de un Traslado definido mediante la llave.
        /// </summary>
        /// <param name="pConexion"></param>
        /// <param name="Empresa"></param>
        /// <param name="Empleado"></param>
        /// <param name="Numero"></param>
        /// <returns></returns>
        public TRegTraslado Traslados_Consulta(string pConexion, int Empresa, int Empleado, int Numero)
        {
            // Starts as an empty record. It is replaced by the loaded Cols on success and
            // otherwise carries only MsgError.
            TRegTraslado traslado = new TRegTraslado();
            try
            {
                // The new TTraslado is stored in the shared _Traslado field and bound to the
                // transaction's connection. No transaction is started for this read.
                _Traslado = new TTraslado(_Transaccion.Conexion);
                if (ValidarConexion(pConexion))
                {
                    // The composite key is Empresa, Empleado and Numero. All three must be set
                    // before ListKey, which looks up the single matching transfer.
                    _Traslado.Cols.Empresa = Empresa;
                    _Traslado.Cols.Empleado = Empleado;
                    _Traslado.Cols.Numero = Numero;
                    if (_Traslado.ListKey())
                    {
                        // On success the returned record is the Cols that ListKey filled. For
                        // example, Empresa 1, Empleado 25, Numero 3 returns that transfer's full
                        // row.
                        traslado = _Traslado.Cols;
                    }
                    else
                    {
                        // When the lookup fails, the caller receives the default record with
                        // MsgError set. Its key fields are not copied back from the parameters.
                        traslado.MsgError = _Traslado.MsgError;
                    }
                }
                else
                {
                    var reg = new TRegTraslado();
                    reg.MsgError = "Conexión inválida";
                    traslado = reg;
                }
                // The connection is closed on the normal path only.
                _Transaccion.Conexion.Close();
                return traslado;
            }
            catch (Exception ex)
            {
                // An exception yields a fresh record with the exception text, and the text is
                // logged as "Traslado_Consulta".
                var reg = new TRegTraslado();
                reg.MsgError = ex.Message;
                traslado = reg;
                WELVAVEX.Mensajes.Metodos.Save_Msg(this, ex.Message, "Traslado_Consulta");
                return traslado;
            }
        }

        /// <summary>
        /// Retorna una lista de los traslados posibles según la consulta de los parámetros.
        /// </summary>
        /// <param name="pConexion"></param>
        /// <param name="pParam"></param>
        /// <returns></returns>
        public List<TRegTraslado> Traslado_Lista(string pConexion, ParamFilter pParam)
        {
            List<TRegTraslado> Lista = new List<TRegTraslado>();
            try
            {
                _Traslado = new TTraslado(_Transaccion.Conexion);
                if (ValidarConexion(pConexion))
                {
                    // On success the result is the data object's ColsList. On failure it is one
                    // record holding the data layer's error.
                    if (_Traslado.Listar(pParam))
                    {
                        Lista = _Traslado.ColsList;
                    }
                    else
                    {
                        var reg = new TRegTraslado();
                        reg.MsgError = _Traslado.MsgError;
                        Lista.Add(reg);
                    }
                }
                else
                {
                    // An invalid connection gives a single record with a fixed message in place of
                    // a list of transfers.
                    var reg = new TRegTraslado();
                    reg.MsgError = "Conexión inválida";
                    Lista = new List<TRegTraslado>() { reg };
                }

                // The connection closes here on the normal path.
                _Transaccion.Conexion.Close();
                return Lista;
            }
            catch (Exception ex)
            {
                // Exceptions are returned as a single error record and logged as "Traslado_Lista".
                var reg = new TRegTraslado();
                reg.MsgError = ex.Message;
                Lista = new List<TRegTraslado>() { reg };
                WELVAVEX.Mensajes.Metodos.Save_Msg(this, ex.Message, "Traslado_Lista");
                return Lista;
            }
        }

        /// <summary>
        /// Modifica el registro de los traslados en la base de datos.
        /// </summary>
        /// <param name="pConexion"></param>
        /// <param name="pTraslado"></param>
        /// <returns></returns>
        public string Traslado_Modificar(string pConexion, TRegTraslado pTraslado)
        {
            try
            {
                // The transaction wraps the single modify. The connection check happens after it
                // begins, so that branch rolls back too.
                _Transaccion.BeginTransaction();
                string MsgError = "";
                if (ValidarConexion(pConexion))
                {
                    _Traslado = new TTraslado(_Transaccion.Conexion);
                    // The caller's transfer record becomes Cols for Modificar.
                    _Traslado.Cols = pTraslado;
                    // On failure the transaction is rolled back and the data layer's message is
                    // returned without commit or close.
                    if (!_Traslado.Modificar())
                    {
                        _Transaccion.RollBack();
                        return MsgError = _Traslado.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return MsgError = "Conexión inválida";
                }
                // Reached only after Modificar succeeds.
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return MsgError;
            }
            catch (Exception ex)
            {
                // Exceptions are rolled back, logged as "Traslado_Modificar" and returned as text.
                _Transaccion.RollBack();
                WELVAVEX.Mensajes.Metodos.Save_Msg(this, ex.Message, "Traslado_Modificar");
                return ex.Message;
            }
        }

        /// <summary>
        /// Guarda el registro en la base de datos.
        /// Esto para cada registro este se deberá de añadir.
        /// </summary>
        /// <param name="pConexion"></param>
        /// <param name="pTraslado"></param>
        /// <returns></returns>
        public string Traslado_Guardar(string pConexion, TRegTraslado pTraslado)
        {
            try
            {
                // Saves only the transfer row. Traslado_GuardarDU is the variant that also creates
                // the personnel action and moves the employee.
                _Transaccion.BeginTransaction();
                string MsgError = "";
                if (ValidarConexion(pConexion))
                {
                    _Traslado = new TTraslado(_Transaccion.Conexion);
                    _Traslado.Cols = pTraslado;
                    // The record is saved exactly as supplied, including the Numero the caller
                    // set.
                    if (!_Traslado.Guardar())
                    {
                        _Transaccion.RollBack();
                        // The message is returned here, right after the rollback.
                        return MsgError = _Traslado.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return MsgError = "Conexión inválida";
                }
                // Reached only after Guardar succeeds.
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return MsgError;
            }
            catch (Exception ex)
            {
                // Exceptions are rolled back, logged as "Traslado_Guardar" and returned as text.
                _Transaccion.RollBack();
                WELVAVEX.Mensajes.Metodos.Save_Msg(this, ex.Message, "Traslado_Guardar");
                return ex.Message;
            }
        }

        /// <summary>
        /// Elimina un registro de traslado.
        /// </summary>
        /// <param name="pConexion"></param>
        /// <param name="Empresa"></param>
        /// <param name="Empleado"></param>
        /// <param name="Numero"></param>
        /// <returns></returns>
        public string Traslado_Eliminar(string pConexion, int Empresa, int Empleado, int Numero)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string MsgError = "";
                if (ValidarConexion(pConexion))
                {
                    _Traslado = new TTraslado(_Transaccion.Conexion);
                    // The delete is keyed by the same composite key used in Traslados_Consulta.
                    _Traslado.Cols.Empresa = Empresa;
                    _Traslado.Cols.Empleado = Empleado;
                    _Traslado.Cols.Numero = Numero;

                    // A false result from Eliminar leads to the rollback and the message return
                    // below.
                    if (!_Traslado.Eliminar())
                    {
                        _Transaccion.RollBack();
                        // The message is returned here, right after the rollback.
                        return MsgError = _Traslado.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return MsgError = "Conexión inválida";
                }
                // Reached only after a successful delete.
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return MsgError;
            }
            catch (Exception ex)
            {
                // Exceptions are rolled back, logged and returned as text.
                _Transaccion.RollBack();
                WELVAVEX.Mensajes.Metodos.Save_Msg(this, ex.Message, "Traslado_Eliminar ");
                return ex.Message;
            }
        }


        //------------------------------------------
        // Métodos para el manejo de TRAslados - Completos
        //------------------------------------------

        /// <summary>
        /// Guarda un traslado de forma completa.
        /// Inserta el registro traslado, el empleado, la accion personal.
        /// Se deberá de ejecutar un Guardar cada vez que se use.
        /// Se inserta una accion personal
        /// Se inserta traslado
        /// Se modifica el área, depto, sección y oficina del empleado.
        /// </summary>
        /// <param name="pConexion"></param>
        /// <param name="pTraslado"></param>
        /// <param name="pComentario"></param>
        /// <returns></returns>
        public string Traslado_GuardarDU(string pConexion, TRegTraslado pTraslado, string pComentario)
        {
            try
            {
                // A single transaction covers every step: personnel action, transfer, employee
                // location, distribution row and location row. The first failing step rolls all of
                // them back, and its message is prefixed with the name of the stage that failed.
                _Transaccion.BeginTransaction();
                string MsgError = "";
                if (ValidarConexion(pConexion))
                {
                    //Guardar la AccionPersonal
                    TRegAccionPersonal accionPersonal = new TRegAccionPersonal();
                    // The personnel action is built from the transfer with type "TRA", state "A",
                    // informative type 0 and the transfer's modifying user.
                    accionPersonal.Empresa = pTraslado.Empresa;
                    accionPersonal.Empleado_id = pTraslado.Empleado;
                    accionPersonal.Tipo = "TRA";
                    // The date is the local current date as a string with a four-digit year, then
                    // two-digit month and day. In .NET custom formats "/" is replaced by the
                    // current culture's date separator, so the separator follows the culture.
                    accionPersonal.Fecha = DateTime.Now.ToString("yyyy/MM/dd");
                    accionPersonal.Comentario = pComentario;
                    accionPersonal.Estado = "A";
                    accionPersonal.TipoAccionInformativa =0 ;
                    accionPersonal.Usuario_Modifica = pTraslado.Usuario_Modifica;
                    _AccionPer = new TAccionPersonal(_Transaccion.Conexion);
                    _AccionPer.cols = accionPersonal;
                    // The action must be saved first. After Guardar, its Numero is read back from
                    // _AccionPer.cols and becomes the transfer's Numero at the next step, which
                    // links the two records.
                    if (!_AccionPer.Guardar())
                    {
                        _Transaccion.RollBack();
                        return MsgError = "Accion Personal: " + _AccionPer.MsgError;
                    }
                    _Traslado = new TTraslado(_Transaccion.Conexion);
                    _Traslado.Cols = pTraslado;
                    // This overrides any Numero the caller put in pTraslado. The transfer is saved
                    // under the action's number.
                    _Traslado.Cols.Numero = _AccionPer.cols.Numero;
                    if (!_Traslado.Guardar())
                    {
                        _Transaccion.RollBack();
                        return MsgError = "Traslado: " + _Traslado.MsgError;
                    }


                    // The employee is loaded by Empresa and Empleado first, so CambiarUbicacion
                    // receives the current record with only the location fields and the user
                    // replaced.
                    _Empleado = new TEmpleado(_Transaccion.Conexion);
                    _Empleado.cols.Empresa = pTraslado.Empresa;
                    _Empleado.cols.Empleado = pTraslado.Empleado;
                    if (_Empleado.ListKey())
                    {
                        _Empleado.cols.Empresa = pTraslado.Empresa;
                        _Empleado.cols.Empleado = pTraslado.Empleado;
                        // The employee's area, depto, sección and oficina are set to the
                        // destination values of the transfer.
                        _Empleado.cols.Area = pTraslado.AreaDestino;
                        _Empleado.cols.Depto = pTraslado.DeptoDestino;
                        _Empleado.cols.Seccion = pTraslado.SeccionDestino;
                        _Empleado.cols.Oficina = pTraslado.OficinaDestino;
                        _Empleado.cols.Usuario_Modifica = pTraslado.Usuario_Modifica;
                        // The distribution and location tables are adjusted only after the
                        // employee's own location changes successfully.
                        if (_Empleado.CambiarUbicacion())
                        {
                            _EmpleadosDistribucion = new TEmpleadosDistribucion(_Transaccion.Conexion);
                            // The query looks for the employee's distribution at the origin
                            // location with Porcentaje 100. For example, origin area 2 and depto 5
                            // matches a row of 100 percent at 2/5.
                            ParamFilter query = new ParamFilter();
                            query.Empresa = pTraslado.Empresa;
                            query.Empleado = pTraslado.Empleado;
                            query.Area = pTraslado.AreaOrigen;
                            query.Depto = pTraslado.DeptoOrigen;
                            query.Seccion = pTraslado.SeccionOrigen;
                            query.Oficina = pTraslado.OficinaOrigen;
                            query.Porcentaje = 100;
                            // A successful listing is not enough on its own. The first element
                            // must also have an Empresa greater than zero before the row is
                            // replaced; otherwise the distribution is left unchanged.
                            if (_EmpleadosDistribucion.Listar(query))
                            {
                                if (_EmpleadosDistribucion.ColsList[0].Empresa > 0)
                                {
                                    // A new object is created with only Empresa and Empleado set
                                    // for Eliminar(true). The same object is then reused to save
                                    // the replacement row.
                                    _EmpleadosDistribucion = new TEmpleadosDistribucion(_Transaccion.Conexion);
                                    _EmpleadosDistribucion.Cols.Empresa = pTraslado.Empresa;
                                    _EmpleadosDistribucion.Cols.Empleado = pTraslado.Empleado;
                                    if (_EmpleadosDistribucion.Eliminar(true))
                                    {
                                        // The replacement distribution places 100 percent of the
                                        // employee at the destination. Continuing the example, a
                                        // destination of area 3 and depto 1 gives a single 100
                                        // percent row at 3/1.
                                        TRegEmpleadosDistribucion reg = new TRegEmpleadosDistribucion();
                                        reg.Empresa = pTraslado.Empresa;
                                        reg.Empleado = pTraslado.Empleado;
                                        reg.Area = pTraslado.AreaDestino;
                                        reg.Depto = pTraslado.DeptoDestino;
                                        reg.Seccion = pTraslado.SeccionDestino;
                                        reg.Oficina = pTraslado.OficinaDestino;
                                        reg.Porcentaje = 100;
                                        reg.Usuario_Modifica = pTraslado.Usuario_Modifica;
                                        _EmpleadosDistribucion.Cols = reg;
                                        // A failure here rolls back the delete just done, along
                                        // with the action, the transfer and the location change.
                                        if (!_EmpleadosDistribucion.Guardar())
                                        {
                                            _Transaccion.RollBack();
                                            return MsgError = "Empleado distribución guardar: " + _EmpleadosDistribucion.MsgError;
                                        }
                                    }
                                    else
                                    {
                                        _Transaccion.RollBack();
                                        return MsgError = "Empleado distribución eliminar: " + _EmpleadosDistribucion.MsgError;
                                    }
                                }

                            } else
                            {
                                // The exact text "No hay datos por mostrar" counts as "nothing to
                                // move" and lets the transfer continue. Any other listing error
                                // rolls everything back. If the data layer changes that wording,
                                // an empty result would start causing rollbacks.
                                if (_EmpleadosDistribucion.MsgError != "No hay datos por mostrar")
                                {
                                    _Transaccion.RollBack();
                                    return MsgError = "Empleado distribución: " + _EmpleadosDistribucion.MsgError;
                                }

                            }

                            // The location table follows the same find, delete and reinsert
                            // pattern as the distribution table. This query filters on the origin
                            // location only, with no Porcentaje.
                            _EmpleadosUbicacion = new TEmpleadosUbicacion(_Transaccion.Conexion);
                            query = new ParamFilter();
                            query.Empresa = pTraslado.Empresa;
                            query.Empleado = pTraslado.Empleado;
                            query.Area = pTraslado.AreaOrigen;
                            query.Depto = pTraslado.DeptoOrigen;
                            query.Seccion = pTraslado.SeccionOrigen;
                            query.Oficina = pTraslado.OficinaOrigen;
                            if (_EmpleadosUbicacion.Listar(query))
                            {
                                // As with the distribution, the row is replaced only when the
                                // first listed element has Empresa greater than zero.
                                if (_EmpleadosUbicacion.ColsList[0].Empresa > 0)
                                {
                                    _EmpleadosUbicacion = new TEmpleadosUbicacion(_Transaccion.Conexion);
                                    _EmpleadosUbicacion.Cols.Empresa = pTraslado.Empresa;
                                    _EmpleadosUbicacion.Cols.Empleado = pTraslado.Empleado;
                                    if (_EmpleadosUbicacion.Eliminar(true))
                                    {
                                        // The new location row holds the destination area, depto,
                                        // sección and oficina, with the transfer's user.
                                        TRegEmpleadosUbicacion reg = new TRegEmpleadosUbicacion();
                                        reg.Empresa = pTraslado.Empresa;
                                        reg.Empleado = pTraslado.Empleado;
                                        reg.Area = pTraslado.AreaDestino;
                                        reg.Depto = pTraslado.DeptoDestino;
                                        reg.Seccion = pTraslado.SeccionDestino;
                                        reg.Oficina = pTraslado.OficinaDestino;
                                        reg.Usuario_Modifica = pTraslado.Usuario_Modifica;
                                        _EmpleadosUbicacion.Cols = reg;
                                        // A failed save rolls back the whole transfer, including
                                        // the location row just deleted.
                                        if (!_EmpleadosUbicacion.Guardar())
                                        {
                                            _Transaccion.RollBack();
                                            return MsgError = "Empleado ubicación guardar: " + _EmpleadosUbicacion.MsgError;
                                        }
                                    }
                                    else
                                    {
                                        _Transaccion.RollBack();
                                        return MsgError = "Empleado ubicación eliminar: " + _EmpleadosUbicacion.MsgError;
                                    }
                                }

                            }
                            else
                            {
                                // The same "no data" message is tolerated here, so an employee
                                // without a location row at the origin is still transferred.
                                if (_EmpleadosUbicacion.MsgError != "No hay datos por mostrar")
                                {
                                    _Transaccion.RollBack();
                                    return MsgError = "Empleado ubicación: " + _EmpleadosUbicacion.MsgError;
                                }

                            }

                        }
                        else
                        {
                            // CambiarUbicacion failed, so the saved action and transfer are rolled
                            // back as well.
                            _Transaccion.RollBack();
                            return MsgError = "Cambiar ubicación: " + _Empleado.MsgError;
                        }
                    }
                    else
                    {
                        // The employee could not be loaded by key. The action and transfer already
                        // saved are rolled back.
                        _Transaccion.RollBack();
                        return MsgError = "Empleado: " + _Empleado.MsgError;
                    }
                }
                else
                {
                    // The connection check fails after the transaction has begun, so it rolls back
                    // here.
                    _Transaccion.RollBack();
                    return MsgError = "Conexión inválida";
                }
                // This line is reached only after all steps succeed.
                _Transaccion.Commit();
                // Close happens only on this success path, after the commit that makes every step
                // permanent.
                _Transaccion.Conexion.Close();
                return MsgError;
            }
            catch (Exception ex)
            {
                // The exception is logged under "Traslado_Guardar", the same context name the
                // plain save method uses, so log entries from both methods appear under that name.
                _Transaccion.RollBack();
                WELVAVEX.Mensajes.Metodos.Save_Msg(this, ex.Message, "Traslado_Guardar");
                return ex.Message;
            }
        }

        #endregion
    }
}
