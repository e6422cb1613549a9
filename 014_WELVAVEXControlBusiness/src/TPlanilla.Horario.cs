/*
 * Cancels personnel actions by reverting the employee data each action type changed, and offers
 * reads and writes for work schedules, employee general information and temporary income or
 * deduction records. Every public entry point first passes pConexion to ValidarConexion and works
 * through the shared _Transaccion connection. Writes begin a transaction, commit and close on
 * success, and roll back on failure. Errors are logged with Save_Msg and handed back as a string
 * or as MsgError on a record. Instance fields such as _Horario, _Empleado and _IngDedTemporales
 * are rebuilt on each call, so none of them carries data from one call to the next.
 */
using System.Collections.Generic;
using System.Data.SqlClient;
using System;
using WELVAVEX.AccesoTablas;
using WELVAVEX.AccesoDatos;
using WELVAVEX.Seguridad;
using WELVAVEX.CuentasPorPagar;
using WELVAVEX.Mensajes;
using WELVAVEX.Planillas;
using WELVAVEX.RH;
using Welvavex.Parametros;

namespace WELVAVEX.ControlBusiness
{
    public partial class TPlanilla : TControlBusiness
    {
        /// <summary>
        /// Returns "" when the cancellation succeeded, or the first error message met. It works on
        /// pTransaccion.Conexion but never begins, commits or rolls back, so the caller owns the
        /// transaction and decides what happens to writes already made when a later step fails. A
        /// Tipo matching no case falls through the switch and returns "" with nothing written.
        /// </summary>
        public string AccionPersonal_Anulaciones_V(ref TTransaction pTransaccion, TRegAccionPersonal pAccionPersonal)
        {
            // Stays "" unless a step fails. Each branch writes at most one message, and later
            // steps are skipped once one is set.
            string xReturn = "";
            _AccionPersonal = new WELVAVEX.Planillas.TAccionPersonal(pTransaccion.Conexion);
            // The action record is bound to the row given by the caller. The Estado "N" set below
            // is what Anular writes in every branch that calls it.
            _AccionPersonal.cols = pAccionPersonal;
            //Cambia el estado de la AP a no Activa.
            _AccionPersonal.cols.Estado = "N";
            _AccionPersonal.cols.Usuario_Modifica = pAccionPersonal.Usuario_Modifica;

            // Tipo is trimmed before matching, so padded codes such as "IC  " still match. A null
            // Tipo throws a NullReferenceException out of this method, because there is no catch
            // here.
            switch (pAccionPersonal.Tipo.Trim())
            {
                // Hire: the action is cancelled first, and only then is the employee closed. If
                // Anular fails, the employee row is left untouched.
                case "IC":
                    //La AP es de Ingreso
                    if (_AccionPersonal.Anular())
                    {
                        // The employee is not loaded before the state change. Only the key
                        // columns, Estado and Usuario_Modifica are filled for CambiarEstado.
                        _Empleado = new WELVAVEX.Planillas.TEmpleado(pTransaccion.Conexion);
                        //Cambia el estado en Empleado a Inactivo 
                        _Empleado.cols.Estado = "C";
                        _Empleado.cols.Empresa = pAccionPersonal.Empresa;
                        _Empleado.cols.Empleado = pAccionPersonal.Empleado_id;
                        _Empleado.cols.Usuario_Modifica = pAccionPersonal.Usuario_Modifica;
                        if (!_Empleado.CambiarEstado())
                        {
                            xReturn = _Empleado.MsgError;
                        }
                    }
                    else
                    {
                        xReturn = _AccionPersonal.MsgError;
                    }
                    break;
                // Raise: the salary before the raise, read from the raise record keyed by the
                // action's Empresa, Empleado and Numero, becomes the employee's salary again.
                // Daily, hourly and foreign-currency figures are derived from it.
                case "AU":
                    //La AP es de Aumento
                    //Aumentos
                    _Aumentos = new WELVAVEX.RH.TAumentos(pTransaccion.Conexion);
                    _Aumentos.Cols.Empresa = pAccionPersonal.Empresa;
                    _Aumentos.Cols.Empleado = pAccionPersonal.Empleado_id;
                    _Aumentos.Cols.Numero = pAccionPersonal.Numero;
                    // These stay 0 unless the raise, employee and jornada type all load.
                    // Salario_Base_Extranjera is written as 0 for any salary currency other than
                    // 1.
                    decimal xSalHora = 0, xSalDia = 0, xSalario_Extranjera = 0;
                    // The loads are nested. A missing raise, employee or jornada type stops the
                    // branch before anything is written, and returns a fixed text naming the table
                    // that failed.
                    if (_Aumentos.ListKey())
                    {
                        _Empleado = new WELVAVEX.Planillas.TEmpleado(pTransaccion.Conexion);
                        //Empleado
                        _Empleado.cols.Empresa = pAccionPersonal.Empresa;
                        _Empleado.cols.Empleado = pAccionPersonal.Empleado_id;
                        if (_Empleado.ListKey())
                        {
                            //TipoJornada
                            _TipoJornada = new WELVAVEX.Planillas.TTipoJornada(pTransaccion.Conexion);
                            // The employee's jornada type supplies the hours and days per period
                            // used to split the salary.
                            _TipoJornada.Cols.Id = _Empleado.cols.TipoJornada;
                            if (_TipoJornada.ListKey())
                            {
                                //Calcula salarios
                                xSalHora = _Aumentos.Cols.SalarioAnterior / (decimal)_TipoJornada.Cols.HorasPeriodo;
                                // Daily rate works the same way over days per period: 240000 over
                                // DiasPeriodo 30 gives 8000. A DiasPeriodo of 0 also throws.
                                xSalDia = _Aumentos.Cols.SalarioAnterior / (decimal)_TipoJornada.Cols.DiasPeriodo;
                                xSalario_Extranjera = 0;
                                //Si es Dólares
                                if (_Empleado.cols.Moneda_Salario == 1)
                                {
                                    // Salary currency 1 also needs the exchange rate from the
                                    // company's general parameters. The result of this ListKey is
                                    // not checked, so the division uses whatever Tipo_Cambio holds
                                    // afterwards.
                                    _ParametrosGenerales = new WELVAVEX.Planillas.TParametrosGenerales(pTransaccion.Conexion);
                                    _ParametrosGenerales.Cols.ID = pAccionPersonal.Empresa;
                                    _ParametrosGenerales.ListKey();
                                    // Foreign amount is the earlier salary over the exchange rate:
                                    // 240000 at Tipo_Cambio 600 gives 400.
                                    xSalario_Extranjera = _Aumentos.Cols.SalarioAnterior / _ParametrosGenerales.Cols.Tipo_Cambio;
                                }
                                // All derived figures are set on the loaded employee record before
                                // the single ActualizarSalario call writes them together.
                                _Empleado.cols.SalarioBase = _Aumentos.Cols.SalarioAnterior;
                                _Empleado.cols.SalDia = xSalDia;
                                _Empleado.cols.SalHora = xSalHora;
                                _Empleado.cols.Usuario_Modifica = pAccionPersonal.Usuario_Modifica;
                                _Empleado.cols.Salario_Base_Extranjera = xSalario_Extranjera;
                                // The result of EliminarEmpleadoNumeroAP in this branch is not
                                // checked, so a failure there still returns "" to the caller.
                                if (!_Empleado.ActualizarSalario())
                                {
                                    xReturn = _Empleado.MsgError;
                                    // This break leaves the switch at once, so neither the
                                    // retroactive cleanup nor Anular runs once the salary update
                                    // has failed.
                                    break;
                                }
                                //Si es retroactivo
                                if (_Aumentos.Cols.Tipo.Trim().ToUpper() == "R")
                                {
                                    // Only raises whose Tipo is "R" after Trim and ToUpper have
                                    // retroactive rows. These are removed by Empresa, Empleado and
                                    // the action number held in NumeroAP.
                                    _AumentosRetroActivo = new WELVAVEX.RH.TAumentosRetroActivos(pTransaccion.Conexion);
                                    _AumentosRetroActivo.Cols.Empresa = pAccionPersonal.Empresa;
                                    _AumentosRetroActivo.Cols.Empleado = pAccionPersonal.Empleado_id;
                                    _AumentosRetroActivo.Cols.NumeroAP = pAccionPersonal.Numero;
                                    _AumentosRetroActivo.EliminarEmpleadoNumeroAP();
                                }
                                //Se anula la accion de personal
                                if (!_AccionPersonal.Anular())
                                {
                                    // Anular runs last here, after the salary restore and any
                                    // retroactive removal, so a failure leaves those earlier
                                    // writes to the caller's transaction.
                                    xReturn = _AccionPersonal.MsgError;
                                }
                            }
                            else 
                            {
                                // Fixed texts are returned here rather than the loader's MsgError,
                                // unlike most other branches.
                                xReturn = "Error en Carga de TTipoJornada";
                            }
                        }
                        else
                        {
                            xReturn = "Error en Carga de TEmpleados";
                        }
                    }
                    else
                    {
                        xReturn = "Error en Carga de TAumentos";
                    }
                    break;
                // A position change is reverted by restoring PuestoAnterior from the change
                // record; a failure of ActualizarPuesto or Anular is returned as the error
                // message.
                case "OC":
                    //La AP es de Cambio Puestos
                    _CambioPuestos = new WELVAVEX.RH.TCambioPuestos(pTransaccion.Conexion);
                    _CambioPuestos.Cols.Empresa = pAccionPersonal.Empresa;
                    _CambioPuestos.Cols.Empleado = pAccionPersonal.Empleado_id;
                    _CambioPuestos.Cols.Numero = pAccionPersonal.Numero;
                    if (_CambioPuestos.ListKey())
                    {
                        // The employee is loaded in full so that ActualizarPuesto receives a
                        // complete record with only Puesto and Usuario_Modifica changed.
                        _Empleado = new WELVAVEX.Planillas.TEmpleado(pTransaccion.Conexion);
                        //Empleado
                        _Empleado.cols.Empresa = pAccionPersonal.Empresa;
                        _Empleado.cols.Empleado = pAccionPersonal.Empleado_id;
                        if (_Empleado.ListKey())
                        {
                            _Empleado.cols.Puesto = _CambioPuestos.Cols.PuestoAnterior;
                            _Empleado.cols.Usuario_Modifica = pAccionPersonal.Usuario_Modifica;
                            if (!_Empleado.ActualizarPuesto())
                            {
                                xReturn = _Empleado.MsgError;
                                break;
                            }
                            //Se anula la accion de personal
                            if (!_AccionPersonal.Anular())
                            {
                                xReturn = _AccionPersonal.MsgError;
                            }
                        }
                        else
                        {
                            // A missing employee reports the loader's own MsgError, while a
                            // missing change record reports a fixed text.
                            xReturn = _Empleado.MsgError;
                        }
                    }
                    else
                    {
                        xReturn = "Error en Carga de TCambioPuesto";
                    }
                    break;
                // Vacation: this branch does not call _AccionPersonal. Only AnularVacaciones runs,
                // with the action's company, employee and number, the current time for both date
                // arguments and the code "V".
                case "VA":
                    //La AP es de Vacaciones
                    _TRH = new WELVAVEX.RH.TRH(pTransaccion.Conexion);
                    if (!_TRH.AnularVacaciones(pAccionPersonal.Empresa, pAccionPersonal.Empleado_id, pAccionPersonal.Numero, DateTime.Now,
                       DateTime.Now, "V"))
                    {
                        // AnularVacaciones returning false is reported with TRH's message. It has
                        // no other effect here.
                        xReturn = _TRH.MsgError;
                    }
                    break;
                // The permit row is set to "N" first and the action is cancelled only if that
                // succeeds; a failure of Anular is returned as the error message.
                case "PE":
                    //La AP es de Permiso
                    _Permisos = new WELVAVEX.RH.TPermisos(pTransaccion.Conexion);
                    // The permit is found by the same three-part key as the action: company,
                    // employee and action number.
                    _Permisos.Cols.Empresa = pAccionPersonal.Empresa;
                    _Permisos.Cols.Empleado = pAccionPersonal.Empleado_id;
                    _Permisos.Cols.Numero = pAccionPersonal.Numero;
                    _Permisos.Cols.Estado = "N";
                    _Permisos.Cols.Usuario_Modifica = pAccionPersonal.Usuario_Modifica;
                    if (_Permisos.ActualizarEstado())
                    {
                        if (!_AccionPersonal.Anular())
                        {
                            xReturn = _AccionPersonal.MsgError;
                        }
                    }
                    else
                    {
                        xReturn = _Permisos.MsgError;
                    }
                    break;
                // Exclusion: the action is cancelled first. Only then is the employee loaded and
                // its Estado set to "A".
                case "EX":
                        //La AP es de Exclusion
                        if (_AccionPersonal.Anular())
                        {
                            //actualiza los registros en Empleados
                            _Empleado = new WELVAVEX.Planillas.TEmpleado(pTransaccion.Conexion);
                            _Empleado.cols.Empresa = pAccionPersonal.Empresa;
                            _Empleado.cols.Empleado = pAccionPersonal.Empleado_id;
                            //Si encuentra el resgistro   
                            if (_Empleado.ListKey())
                            {
                                //Cambia el estado en Empleado a activo
                                _Empleado.cols.Estado = "A";
                                // The key columns are set again after the load, so CambiarEstado
                                // targets the action's employee whatever ListKey placed in cols.
                                _Empleado.cols.Empresa = pAccionPersonal.Empresa;
                                _Empleado.cols.Empleado = pAccionPersonal.Empleado_id;
                                _Empleado.cols.Usuario_Modifica = pAccionPersonal.Usuario_Modifica;
                                //Pregunta si error en cambiar estado
                                if (!_Empleado.CambiarEstado())
                                {
                                    xReturn = _Empleado.MsgError;
                                }
                            }
                            else //Si no encuentra el registro empleado
                            {
                                // A failed cancellation or a missing employee each return the
                                // matching object's message, and nothing after that point runs.
                                xReturn = _Empleado.MsgError;
                            }
                        }
                        else
                        {
                            xReturn = _AccionPersonal.MsgError;
                        }
                    break;
                // Sick leave: three writes happen in a fixed order. First the leave row's Estado
                // becomes "N", then the action is cancelled, then the employee's Estado becomes
                // "X". Each step runs only if the one before it succeeded.
                case "IN":
                    //La AP es de Incapacidad 
                    _Incapacidad = new WELVAVEX.RH.TIncapacidad(pTransaccion.Conexion);
                    _Incapacidad.Cols.Empresa = pAccionPersonal.Empresa;
                    _Incapacidad.Cols.Empleado = pAccionPersonal.Empleado_id;
                    _Incapacidad.Cols.Numero = pAccionPersonal.Numero;
                    _Incapacidad.Cols.Estado = "N";
                    _Incapacidad.Cols.Usuario_Modifica = pAccionPersonal.Usuario_Modifica;
                    if (_Incapacidad.ModificarEstado())
                    {
                        if (_AccionPersonal.Anular())
                        {
                            //actualiza los registros en Empleados
                            _Empleado = new WELVAVEX.Planillas.TEmpleado(pTransaccion.Conexion);
                            _Empleado.cols.Empresa = pAccionPersonal.Empresa;
                            _Empleado.cols.Empleado = pAccionPersonal.Empleado_id;
                            if (_Empleado.ListKey())
                            {
                                //Cambia el estado en Empleado a Incapacitado
                                _Empleado.cols.Estado = "X";
                                // The key columns are set again after ListKey, as in the exclusion
                                // branch, before ActualizarIncapacidado writes the state.
                                _Empleado.cols.Empresa = pAccionPersonal.Empresa;
                                _Empleado.cols.Empleado = pAccionPersonal.Empleado_id;
                                _Empleado.cols.Usuario_Modifica = pAccionPersonal.Usuario_Modifica;
                                if (!_Empleado.ActualizarIncapacidado())
                                {
                                    xReturn = _Empleado.MsgError;
                                }
                            }
                            else
                            {
                                xReturn = _Empleado.MsgError;
                            }
                        }
                        else
                        {
                            xReturn = _AccionPersonal.MsgError;
                        }
                    }
                    else
                    {
                        xReturn = _Incapacidad.MsgError;
                    }
                    break;
                // Transfer: the origin location stored with the transfer record is copied back
                // onto the employee. The location is changed before the action is cancelled.
                case "TRA":

                    _Traslado = new WELVAVEX.RH.TTraslado(pTransaccion.Conexion);
                    _Traslado.Cols.Empresa = pAccionPersonal.Empresa;
                    _Traslado.Cols.Empleado = pAccionPersonal.Empleado_id;
                    _Traslado.Cols.Numero = pAccionPersonal.Numero;
                    if (_Traslado.ListKey())  /*Existe traslado*/
                    {
                        //actualiza los registros en Empleados
                        _Empleado = new WELVAVEX.Planillas.TEmpleado(pTransaccion.Conexion);
                        _Empleado.cols.Empresa = pAccionPersonal.Empresa;
                        _Empleado.cols.Empleado = pAccionPersonal.Empleado_id;
                        if (_Empleado.ListKey())    /*Existe Empleado*/
                        {
                            // Only Area, Depto, Seccion and Oficina are replaced on the loaded
                            // employee. CambiarUbicacion then writes them along with
                            // Usuario_Modifica.
                            _Empleado.cols.Empresa = pAccionPersonal.Empresa;
                            _Empleado.cols.Empleado = pAccionPersonal.Empleado_id;
                            _Empleado.cols.Area = _Traslado.Cols.AreaOrigen;
                            _Empleado.cols.Depto = _Traslado.Cols.DeptoOrigen;
                            _Empleado.cols.Seccion = _Traslado.Cols.SeccionOrigen;
                            _Empleado.cols.Oficina = _Traslado.Cols.OficinaOrigen;
                            _Empleado.cols.Usuario_Modifica = pAccionPersonal.Usuario_Modifica;
                            if (_Empleado.CambiarUbicacion())
                            {
                                if (!_AccionPersonal.Anular())
                                {
                                    xReturn = _AccionPersonal.MsgError;
                                }
                            }
                            else
                            {
                                // If CambiarUbicacion fails, Anular is never reached, so the
                                // action stays active.
                                xReturn = _Empleado.MsgError;
                            }
                        }
                        else
                        {
                            xReturn = _Empleado.MsgError;
                        }
                    }
                    else
                    {
                        xReturn = _Traslado.MsgError;
                    }
                    break;
                // Warnings, suspensions, other-type actions, retroactive actions and "CE" actions
                // change no other table, so cancelling the action row is the whole work.
                case "AM":
                    //La AP es de Amonestacion
                    if (!_AccionPersonal.Anular())
                    {
                        xReturn = _AccionPersonal.MsgError;
                    }
                    break;
                case "SU":
                    //La AP es de Suspension
                    if (!_AccionPersonal.Anular())
                    {
                        xReturn = _AccionPersonal.MsgError;
                    }
                    break;
                case "OTR":
                    //La AP es de Otro Tipo
                    if (!_AccionPersonal.Anular())
                    {
                        xReturn = _AccionPersonal.MsgError;
                    }
                    break;
                // Category: the category record, the employee and the employee's jornada type must
                // all load. Failure of any load returns that object's MsgError.
                case "CA":
                    //La AP es de Categoria
                    _CategoriasAP = new WELVAVEX.RH.TCategoriasAP(pTransaccion.Conexion);
                    _CategoriasAP.Cols.Empresa = pAccionPersonal.Empresa;
                    _CategoriasAP.Cols.Empleado = pAccionPersonal.Empleado_id;
                    _CategoriasAP.Cols.Numero = pAccionPersonal.Numero;
                    if (_CategoriasAP.ListKey())
                    {
                        _Empleado = new WELVAVEX.Planillas.TEmpleado(pTransaccion.Conexion);
                        //Empleado
                        _Empleado.cols.Empresa = pAccionPersonal.Empresa;
                        _Empleado.cols.Empleado = pAccionPersonal.Empleado_id;
                        if (_Empleado.ListKey())
                        {
                            //TipoJornada
                            _TipoJornada = new WELVAVEX.Planillas.TTipoJornada(pTransaccion.Conexion);
                            _TipoJornada.Cols.Id = _Empleado.cols.TipoJornada;
                            // In this branch the jornada load only gates the cancellation. None of
                            // its columns are read.
                            if (_TipoJornada.ListKey())
                            {
                                //Se anula la accion de personal
                                if (_AccionPersonal.Anular())
                                {
                                    // Unlike the other reverting branches, here the action is
                                    // cancelled before the employee is changed. The origin
                                    // category is then restored with CambiarCategoria.
                                    _Empleado.cols.Categoria = _CategoriasAP.Cols.CategoriaOrigen;
                                    _Empleado.cols.Empresa = pAccionPersonal.Empresa;
                                    _Empleado.cols.Empleado = pAccionPersonal.Empleado_id;
                                    _Empleado.cols.Usuario_Modifica = pAccionPersonal.Usuario_Modifica;
                                    if (!_Empleado.CambiarCategoria())
                                    {
                                        xReturn = _Empleado.MsgError;
                                    }
                                }
                                else
                                {
                                    xReturn = _AccionPersonal.MsgError;
                                }
                            }
                            else
                            {
                                xReturn = _TipoJornada.MsgError;
                            }
                        }
                        else
                        {
                            xReturn = _Empleado.MsgError;
                        }
                    }
                    else
                    {
                        xReturn = _CategoriasAP.MsgError;
                    }
                    break;
                // Unworked hours: the record is loaded first, so Modificar writes back the stored
                // columns, with only Usuario_Modifica set from the action. The action is cancelled
                // only after that write succeeds.
                case "HNL":
                    //La AP es de horas no laboradas
                    _HorasNoLaboradas = new WELVAVEX.RH.THorasNoLaboradas(pTransaccion.Conexion);
                    _HorasNoLaboradas.Cols.Empresa = pAccionPersonal.Empresa;
                    _HorasNoLaboradas.Cols.Empleado = pAccionPersonal.Empleado_id;
                    _HorasNoLaboradas.Cols.Numero = pAccionPersonal.Numero;
                    if (_HorasNoLaboradas.ListKey())
                    {
                        //Modificar el estado de la tabla de horas no laboradas
                        _HorasNoLaboradas.Cols.Usuario_Modifica = pAccionPersonal.Usuario_Modifica;
                        if (_HorasNoLaboradas.Modificar())
                        {
                            if (!_AccionPersonal.Anular())
                            {
                                xReturn = _AccionPersonal.MsgError;
                            }
                        }
                        else
                        {
                            // A failed load and a failed update both surface THorasNoLaboradas'
                            // message.
                            xReturn = _HorasNoLaboradas.MsgError;
                        }
                    }
                    else
                    {
                        xReturn = _HorasNoLaboradas.MsgError;
                    }
                    break;
                case "REC":
                    //La AP es de retroactivo
                    if (!_AccionPersonal.Anular())
                    {
                        xReturn = _AccionPersonal.MsgError;
                    }
                    break;
                case "CE":
                    if (!_AccionPersonal.Anular())
                    {
                        xReturn = _AccionPersonal.MsgError;
                    }
                    break;
            }

            // The empty string means every step in the chosen branch succeeded, or that Tipo
            // matched no case.
            return xReturn;
        }

        /// <summary>
        /// Runs in its own transaction, unlike AccionPersonal_Anulaciones_V, and writes only the
        /// action row's Estado as "N". It changes no other table whatever the action type. Returns
        /// "" on success, "Conexión inválida" for a rejected connection, or the failure message.
        /// </summary>
        public string AccionPersonal_Amonestaciones_Anular(string pConexion, TRegAccionPersonal pAccionPersonal)
        {
            try
            {
                string xReturn = "";
                string xEstado = "N";
                if (ValidarConexion(pConexion))
                {
                    _Transaccion.BeginTransaction();

                    WELVAVEX.Planillas.TAccionPersonal clsAccionPersonal = new WELVAVEX.Planillas.TAccionPersonal(_Transaccion.Conexion);
                    // The caller's record is used as given, with only Estado replaced, so
                    // ActualizarEstado takes the key and Usuario_Modifica from pAccionPersonal.
                    clsAccionPersonal.cols = pAccionPersonal;
                    clsAccionPersonal.cols.Estado = xEstado;
                    if (!clsAccionPersonal.ActualizarEstado())
                    {
                        // A failed update is raised as an exception, so the shared catch below
                        // rolls back, logs the message and returns it.
                        throw new Exception(clsAccionPersonal.MsgError);
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return xReturn = "Conexión inválida";
                }
                // The connection is closed only on this success path. The invalid-connection and
                // catch paths return without closing it.
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return xReturn;
            }
            catch (Exception xError)
            {
                _Transaccion.RollBack();
                WELVAVEX.Mensajes.Metodos.Save_Msg(this, xError.Message, "AccionPersonal_Amonestaciones_Anular");
                return xError.Message;
            }
        }


        /// <summary>
        /// Looks up one schedule slot by jornada type, day and hour without a transaction. A slot
        /// that is not found gives back an empty TRegHorario with no MsgError, so callers can tell
        /// "not found" from an error only by the empty fields.
        /// </summary>
        public TRegHorario Horario_Consulta(string pConexion, int pTipoJornada, int pDia, int pHora)
        {
            TRegHorario xReturn = new TRegHorario();
            try
            {
                _Horario = new WELVAVEX.Planillas.THorario(_Transaccion.Conexion);
                if (ValidarConexion(pConexion))
                {
                    _Horario = new WELVAVEX.Planillas.THorario(_Transaccion.Conexion);
                    _Horario.Cols.TipoJornada = pTipoJornada;
                    _Horario.Cols.Dia = pDia;
                    _Horario.Cols.Hora = pHora;
                    if (_Horario.ListKey())
                    {
                        // The loader's own Cols record is returned, filled by ListKey.
                        xReturn = _Horario.Cols;
                    }
                }
                else
                {
                    xReturn = new TRegHorario { MsgError = "Conexión inválida" };
                }
                _Transaccion.Conexion.Close();
                return xReturn;
            }
            catch (Exception xError)
            {
                // Exceptions come back as a new record carrying only MsgError, and the connection
                // is not closed on this path.
                xReturn = new TRegHorario { MsgError = xError.Message };
                WELVAVEX.Mensajes.Metodos.Save_Msg(this, xError.Message, "Horario_Consulta ");
                return xReturn;
            }
        }

        /// <summary>
        /// Returns the rows selected by pParam. Any failure comes back as a one-element list whose
        /// single record carries MsgError, so callers must check the first element rather than the
        /// count.
        /// </summary>
        public List<TRegHorario> Horario_Listar(string pConexion, ParamFilter pParam)
        {
            List<TRegHorario> xReturn = new List<TRegHorario>();
            try
            {
                if (ValidarConexion(pConexion))
                {
                    _Horario = new WELVAVEX.Planillas.THorario(_Transaccion.Conexion);
                    if (_Horario.Listar(pParam))
                    {
                        // The loader's ColsList is returned as it stands. An empty result here is
                        // a successful query with no rows.
                        xReturn = _Horario.ColsList;
                    }
                    else
                    {
                        xReturn.Add(new TRegHorario { MsgError = _Horario.MsgError });
                    }
                }
                else
                {
                    xReturn.Add(new TRegHorario { MsgError = "Conexión inválida" });
                }
                _Transaccion.Conexion.Close();
                return xReturn;
            }
            catch (Exception xError)
            {
                // RollBack is called even though this read began no transaction.
                _Transaccion.RollBack();
                xReturn.Add(new TRegHorario { MsgError = xError.Message });
                WELVAVEX.Mensajes.Metodos.Save_Msg(this, xError.Message, "Horario_Listar ");
                return xReturn;
            }
        }

        /// <summary>
        /// The transaction is begun before the connection check, and is rolled back when the check
        /// fails. Success returns "Proceso Exitoso", whereas Horario_Modificar and Horario_Eliminar
        /// return "" on success, so callers must compare each method's success value separately.
        /// </summary>
        public string Horario_Guardar(string pConexion, TRegHorario pHorario)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string xReturn = "";
                if (ValidarConexion(pConexion))
                {
                    _Horario = new WELVAVEX.Planillas.THorario(_Transaccion.Conexion);
                    _Horario.Cols = pHorario;
                    if (!_Horario.Guardar())
                    {
                        _Transaccion.RollBack();
                        // On a failed save the transaction is rolled back and the connection left
                        // open before returning the loader's message.
                        return xReturn = _Horario.MsgError;
                    }
                    else
                    {
                        xReturn = "Proceso Exitoso";
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return xReturn = "Conexión inválida";
                }
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return xReturn;
            }
            catch (Exception xError)
            {
                _Transaccion.RollBack();
                WELVAVEX.Mensajes.Metodos.Save_Msg(this, xError.Message, "Horario_Guardar ");
                return xError.Message;
            }
        }

        /// <summary>
        /// Same flow as Horario_Guardar but calls Modificar on the caller's record, and returns ""
        /// on success.
        /// </summary>
        public string Horario_Modificar(string pConexion, TRegHorario pHorario)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string xReturn = "";
                if (ValidarConexion(pConexion))
                {
                    _Horario = new WELVAVEX.Planillas.THorario(_Transaccion.Conexion);
                    _Horario.Cols = pHorario;
                    if (!_Horario.Modificar())
                    {
                        _Transaccion.RollBack();
                        return xReturn = _Horario.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return xReturn = "Conexión inválida";
                }
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return xReturn;
            }
            catch (Exception xError)
            {
                _Transaccion.RollBack();
                WELVAVEX.Mensajes.Metodos.Save_Msg(this, xError.Message, "Horario_Modificar ");
                return xError.Message;
            }
        }

        /// <summary>
        /// Deletes the one schedule slot identified by jornada type, day and hour, inside its own
        /// transaction. Returns "" on success or the error text.
        /// </summary>
        public string Horario_Eliminar(string pConexion, int pTipoJornada, int pDia, int pHora)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string xReturn = "";
                if (ValidarConexion(pConexion))
                {
                    _Horario = new WELVAVEX.Planillas.THorario(_Transaccion.Conexion);
                    _Horario.Cols.TipoJornada = pTipoJornada;
                    _Horario.Cols.Dia = pDia;
                    _Horario.Cols.Hora = pHora;
                    if (!_Horario.Eliminar())
                    {
                        _Transaccion.RollBack();
                        return xReturn = _Horario.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return xReturn = "Conexión inválida";
                }
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return xReturn;
            }
            catch (Exception xError)
            {
                _Transaccion.RollBack();
                WELVAVEX.Mensajes.Metodos.Save_Msg(this, xError.Message, "Horario_Eliminar ");
                return xError.Message;
            }
        }


        /// <summary>
        /// Returns null when the connection is rejected, and an empty TRegInfoGeneral when the
        /// query finds nothing. With no try block, exceptions from ConsultarInfoGeneral reach the
        /// caller. The connection is not closed here.
        /// </summary>
        public TRegInfoGeneral Consulta_InfoGeneral(string pConexion, int pEmpresa, int pEmpleado)
        {
            TRegInfoGeneral xReturn = new TRegInfoGeneral();
            // The loader is built from _Transaccion.Conexion before ValidarConexion runs.
            WELVAVEX.Planillas.TInfoGeneral xInfoGeneral = new WELVAVEX.Planillas.TInfoGeneral(_Transaccion.Conexion);
            if (ValidarConexion(pConexion))
            {
                if (xInfoGeneral.ConsultarInfoGeneral(pEmpresa, pEmpleado))
                {
                    xReturn = xInfoGeneral.cols;
                }
                return xReturn;
            }
            else
                return null;
        }

        /// <summary>
        /// Same contract as Consulta_InfoGeneral: null for a rejected connection, an empty list
        /// when the query returns false, otherwise the loader's ListaContactos.
        /// </summary>
        public List<TRegContactosEmergencia> Consulta_ContactosEmergencia(string pConexion, int pEmpresa, int pEmpleado)
        {
            List<TRegContactosEmergencia> xReturn = new List<TRegContactosEmergencia>();
            WELVAVEX.Planillas.TInfoGeneral xInfoGeneral = new WELVAVEX.Planillas.TInfoGeneral(_Transaccion.Conexion);
            if (ValidarConexion(pConexion))
            {
                if (xInfoGeneral.ConsultarContactosEmergencia(pEmpresa, pEmpleado))
                {
                    xReturn = xInfoGeneral.ListaContactos;
                }
                return xReturn;
            }
            else
            { 
                return null; 
            }
        }

        /// <summary>
        /// Returns null for a rejected connection. Otherwise it returns ListaDocumentos from the
        /// loader directly, whatever ConsultarDocumentos returned, so the value on failure is
        /// whatever that property holds and not the empty list built above.
        /// </summary>
        public List<TRegDocumentoEmpleado> Consulta_Documentos(string pConexion, int pEmpresa, int pEmpleado)
        {
            List<TRegDocumentoEmpleado> xReturn = new List<TRegDocumentoEmpleado>();
            WELVAVEX.Planillas.TInfoGeneral xDocumentos = new WELVAVEX.Planillas.TInfoGeneral(_Transaccion.Conexion);
            if (ValidarConexion(pConexion))
            {
                if (xDocumentos.ConsultarDocumentos(pEmpresa, pEmpleado))
                {
                    xReturn = xDocumentos.ListaDocumentos;
                }
                return xDocumentos.ListaDocumentos;
            }
            else
            { 
                return null; 
            }
        }

        /// <summary>
        /// Looks up one temporary income or deduction by company, employee, concept and Tipo. When
        /// the row is missing, the empty record returned carries the loader's MsgError, unlike
        /// Horario_Consulta.
        /// </summary>
        public TRegIngDedTemporales IngDedTemporales_Consulta(string pConexion, int pEmpresa, int pEmpleado, int pIngresoDeduccion, string pTipo)
        {
            TRegIngDedTemporales xReturn = new TRegIngDedTemporales();
            try
            {
                _IngDedTemporales = new WELVAVEX.Planillas.TIngDedTemporales(_Transaccion.Conexion);
                if (ValidarConexion(pConexion))
                {
                    _IngDedTemporales = new WELVAVEX.Planillas.TIngDedTemporales(_Transaccion.Conexion);
                    _IngDedTemporales.Cols.Empresa = pEmpresa;
                    _IngDedTemporales.Cols.Empleado = pEmpleado;
                    _IngDedTemporales.Cols.IngresoDeduccion = pIngresoDeduccion;
                    _IngDedTemporales.Cols.Tipo = pTipo;
                    if (_IngDedTemporales.ListKey())
                    {
                        xReturn = _IngDedTemporales.Cols;
                    }
                    else
                    {
                        xReturn.MsgError = _IngDedTemporales.MsgError;
                    }
                }
                else
                {
                    xReturn = new TRegIngDedTemporales { MsgError = "Conexión inválida" };
                }
                _Transaccion.Conexion.Close();
                return xReturn;
            }
            catch (Exception xError)
            {
                xReturn = new TRegIngDedTemporales { MsgError = xError.Message };
                WELVAVEX.Mensajes.Metodos.Save_Msg(this, xError.Message, "IngDedTemporales_Consulta ");
                return xReturn;
            }
        }

        /// <summary>
        /// Lists temporary incomes matching company, employee, concept, Tipo and Clase through
        /// ListarIngTemporales. Any failure comes back as a one-element list with MsgError set.
        /// </summary>
        public List<TRegIngDedTemporales> IngTempDist_Consulta(string pConexion, int pEmpresa, int pEmpleado, int pIngresoDeduccion, string pTipo, string pClase)
        {
            List<TRegIngDedTemporales> xReturn = new List<TRegIngDedTemporales>();
            try
            {
                _IngDedTemporales = new WELVAVEX.Planillas.TIngDedTemporales(_Transaccion.Conexion);
                if (ValidarConexion(pConexion))
                {
                    _IngDedTemporales = new WELVAVEX.Planillas.TIngDedTemporales(_Transaccion.Conexion);
                    _IngDedTemporales.Cols.Empresa = pEmpresa;
                    _IngDedTemporales.Cols.Empleado = pEmpleado;
                    _IngDedTemporales.Cols.IngresoDeduccion = pIngresoDeduccion;
                    _IngDedTemporales.Cols.Tipo = pTipo;
                    _IngDedTemporales.Cols.Clase = pClase;
                    if (_IngDedTemporales.ListarIngTemporales())
                    {
                        xReturn = _IngDedTemporales.ColsList;
                    }
                    else
                    {
                        xReturn.Add(new TRegIngDedTemporales { MsgError = _IngDedTemporales.MsgError });
                    }
                }
                else
                {
                    xReturn.Add(new TRegIngDedTemporales { MsgError = "Conexión inválida" });
                }
                _Transaccion.Conexion.Close();
                return xReturn;
            }
            catch (Exception xError)
            {
                xReturn.Add(new TRegIngDedTemporales { MsgError = xError.Message });
                WELVAVEX.Mensajes.Metodos.Save_Msg(this, xError.Message, "IngTempDist_Consulta ");
                return xReturn;
            }
        }

        /// <summary>
        /// Filtered listing through pParam, with the same one-element error list convention as
        /// Horario_Listar. The catch also calls RollBack on a read that began no transaction.
        /// </summary>
        public List<TRegIngDedTemporales> IngDedTemporales_Listar(string pConexion, ParamFilter pParam)
        {
            List<TRegIngDedTemporales> xReturn = new List<TRegIngDedTemporales>();
            try
            {
                if (ValidarConexion(pConexion))
                {
                    _IngDedTemporales = new WELVAVEX.Planillas.TIngDedTemporales(_Transaccion.Conexion);
                    if (_IngDedTemporales.Listar(pParam))
                    {
                        xReturn = _IngDedTemporales.ColsList;
                    }
                    else
                    {
                        xReturn.Add(new TRegIngDedTemporales { MsgError = _IngDedTemporales.MsgError });
                    }
                }
                else
                {
                    xReturn.Add(new TRegIngDedTemporales { MsgError = "Conexión inválida" });
                }
                _Transaccion.Conexion.Close();
                return xReturn;
            }
            catch (Exception xError)
            {
                _Transaccion.RollBack();
                xReturn.Add(new TRegIngDedTemporales { MsgError = xError.Message });
                WELVAVEX.Mensajes.Metodos.Save_Msg(this, xError.Message, "IngDedTemporales_Listar ");
                return xReturn;
            }
        }

        /// <summary>
        /// Saves one record in its own transaction. Success and the invalid-connection case differ
        /// only by the text: "" or "Conexión inválida".
        /// </summary>
        public string IngDedTemporales_Guardar(string pConexion, TRegIngDedTemporales pIngDedTemporales)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string xReturn = "";
                if (ValidarConexion(pConexion))
                {
                    _IngDedTemporales = new WELVAVEX.Planillas.TIngDedTemporales(_Transaccion.Conexion);
                    _IngDedTemporales.Cols = pIngDedTemporales;
                    if (!_IngDedTemporales.Guardar())
                    {
                        _Transaccion.RollBack();
                        return xReturn = _IngDedTemporales.MsgError;
                    }
                    else
                    { xReturn = ""; }
                }
                else
                {
                    _Transaccion.RollBack();
                    return xReturn = "Conexión inválida";
                }
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return xReturn;
            }
            catch (Exception xError)
            {
                _Transaccion.RollBack();
                WELVAVEX.Mensajes.Metodos.Save_Msg(this, xError.Message, "IngDedTemporales_Guardar ");
                return xError.Message;
            }
        }

        /// <summary>
        /// Replaces a whole set in one transaction. Existing rows are deleted first, then each item
        /// in pIngresoDeduccionTemp is saved, and any failure rolls back both the delete and every
        /// save made so far. An empty list commits the delete alone, leaving the scope with no
        /// rows.
        /// </summary>
        public string IngDedTemporales_ListGuardar(string pConexion, List<TRegIngDedTemporales> pIngresoDeduccionTemp, int pEmpresa, int pId, string pTipo, bool pPorEmpleado)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string xReturn = "";
                if (ValidarConexion(pConexion))
                {
                    _IngDedTemporales = new WELVAVEX.Planillas.TIngDedTemporales(_Transaccion.Conexion);
                    // Eliminar takes its scope from these columns: company and Tipo always, plus
                    // the employee when pPorEmpleado is true or the concept when it is false. For
                    // example, pPorEmpleado true with pId 15 scopes the delete to employee 15.
                    _IngDedTemporales.Cols.PorEmpleado = pPorEmpleado;
                    _IngDedTemporales.Cols.Empresa = pEmpresa;
                    _IngDedTemporales.Cols.Tipo = pTipo;
                    if (pPorEmpleado)
                    { _IngDedTemporales.Cols.Empleado = pId; }
                    else
                    {
                        _IngDedTemporales.Cols.IngresoDeduccion = pId;
                    }
                    if (!_IngDedTemporales.Eliminar())
                    {
                        _Transaccion.RollBack();
                        return xReturn = _IngDedTemporales.MsgError;
                    }
                    foreach (TRegIngDedTemporales item in pIngresoDeduccionTemp)
                    {
                        // Cols is replaced by each item, so every saved row takes its company,
                        // employee, concept and Tipo from the item itself, not from pEmpresa, pId
                        // or pTipo.
                        _IngDedTemporales.Cols = item;
                        if (!_IngDedTemporales.Guardar())
                        {
                            _Transaccion.RollBack();
                            return xReturn = _IngDedTemporales.MsgError;
                        }
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return xReturn = "Conexión inválida";
                }
                // The commit happens only after every item has saved. The method then returns "",
                // which is also what it returns after an empty list.
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return xReturn;
            }
            catch (Exception xError)
            {
                _Transaccion.RollBack();
                WELVAVEX.Mensajes.Metodos.Save_Msg(this, xError.Message, "IngDedTemporales_ListGuardar");
                return xError.Message;
            }
        }


    }
}
