/*
 * Runs payroll processes and maintains work schedules. Each public method validates pConexion with
 * ValidarConexion, builds table components on _Transaccion.Conexion and calls them in a fixed
 * order. The component fields (_Planilla, _Audit, _TipoPlanilla, _HorarioMarcas and others) are
 * reassigned on every call. In the writing methods, a failing step rolls back the transaction and
 * returns that component's MsgError. Success commits, closes the connection and returns text, and
 * an exception is rolled back, logged through Metodos.Save_Msg and returned as its message.
 * Several processes also write a TAudit trace and a TAuditoria entry, and the list methods return
 * either records or one entry whose MsgError holds the error.
 */
using System;
using System.Collections.Generic;
using WELVAVEX.Planillas;
using WELVAVEX.AccesoTablas;
using WELVAVEX.Mensajes;
using WELVAVEX.Contabilidad;
using WELVAVEX.CuentasPorPagar;
using WELVAVEX.Reportes;

namespace WELVAVEX.ControlBusiness
{
    public partial class TPlanilla : TControlBusiness
    {
        /// <summary>
        /// Closes the current payroll period and moves the payroll type on to the next one, all in
        /// one transaction. It returns an empty string on success, and any other text is an error
        /// message from a failing component or from an exception. The order matters: the close runs
        /// on the period as passed in, the audit key refers to that closed NumNomina, and only then
        /// are the dates advanced and written to the payroll type.
        /// </summary>
        public string GenerarCierrePlanilla(string pConexion, TRegPlanilla pParametros)
        {
            try
            {
                // The transaction is opened before the connection check, so every exit below,
                // including the invalid-connection branch, ends in either RollBack or Commit.
                _Transaccion.BeginTransaction();
                // Stays empty unless a step fails; an empty return is what tells the caller the
                // close succeeded.
                string MsgError = "";
                if (ValidarConexion(pConexion))
                {
                    // Every period attribute of the payroll being closed is copied onto the
                    // component before GenerarCierrePlanilla reads them: keys, day and hour
                    // counts, both dates and UltimaMes.
                    _Planilla = new TPlanillas(_Transaccion.Conexion);
                    _Planilla.Cols.Empresa = pParametros.Empresa;
                    _Planilla.Cols.TipoPlanilla = pParametros.TipoPlanilla;
                    _Planilla.Cols.Periodicidad = pParametros.Periodicidad;
                    _Planilla.Cols.NumNomina = pParametros.NumNomina;
                    _Planilla.Cols.DiasPeriodo = pParametros.DiasPeriodo;
                    _Planilla.Cols.HrsPeriodo = pParametros.HrsPeriodo;
                    _Planilla.Cols.FechaDesde = pParametros.FechaDesde;
                    _Planilla.Cols.FechaHasta = pParametros.FechaHasta;
                    _Planilla.Cols.UltimaMes = pParametros.UltimaMes;
                    // If the close reports failure, nothing else is attempted and the component's
                    // own message goes back to the caller.
                    if (!_Planilla.GenerarCierrePlanilla())
                    {
                        _Transaccion.RollBack();
                        return (MsgError = _Planilla.MsgError);

                    }


                    //Auditar y Guardar traza 
                    _Audit = new TAudit(_Transaccion.Conexion);
                    _Audit.Cols.Type = "I";
                    _Audit.Cols.TableName = "CIERREPLANILLA";
                    _Audit.Cols.PrimaryKeyField = "Empresa|TipoPlanilla|NumNomina";
                    _Audit.Cols.PrimaryKeyValue = pParametros.Empresa.ToString() + "|" + pParametros.TipoPlanilla.ToString() + "|" + pParametros.NumNomina.ToString();
                    _Audit.Cols.FieldName = String.Empty;
                    _Audit.Cols.OldValue = String.Empty;
                    _Audit.Cols.NewValue = String.Empty;
                    _Audit.Cols.Usuario_ID = pParametros.Usuario_ID;
                    _Audit.Cols.Module = pParametros.Modulo;
                    _Audit.Cols.EsProceso = true;

                    // A failed audit write also undoes the close, because both run in the same
                    // transaction.
                    if (!_Audit.Guardar())
                    {
                        _Transaccion.RollBack();
                        return (MsgError = _Audit.MsgError);
                    }


                    // Computes the period that follows the one just closed, overwriting
                    // pParametros.FechaDesde and FechaHasta. A Periodicidad value with no matching
                    // case leaves both dates unchanged, just as case 6 does explicitly.
                    switch (pParametros.Periodicidad)
                    {
                        case 1://Mensual
                            // Moves the start forward one calendar month and ends the period on
                            // that month's last day. For example, FechaDesde 1 Jan 2024 becomes 1
                            // Feb 2024 and FechaHasta becomes 29 Feb 2024, since DaysInMonth
                            // counts leap years. If the start is not the 1st, AddMonths keeps the
                            // day where possible and clamps it otherwise, so 31 Jan becomes 29
                            // Feb.
                            pParametros.FechaDesde = pParametros.FechaDesde.AddMonths(1);
                            pParametros.FechaHasta = new DateTime(pParametros.FechaDesde.Year, pParametros.FechaDesde.Month, DateTime.DaysInMonth(pParametros.FechaDesde.Year, pParametros.FechaDesde.Month));
                            break;
                        case 2://Enero - Diciembre
                            // Uses the same month-forward computation as case 1, so a period that
                            // started on the 1st becomes the whole following month.
                            pParametros.FechaDesde = pParametros.FechaDesde.AddMonths(1);
                            pParametros.FechaHasta = new DateTime(pParametros.FechaDesde.Year, pParametros.FechaDesde.Month, DateTime.DaysInMonth(pParametros.FechaDesde.Year, pParametros.FechaDesde.Month));
                            break;
                        case 3://Quincenal
                            // A period starting on the 1st is treated as the first half, so the
                            // next one runs from the 16th to month end. Any other start day is
                            // treated as the second half, so the next one runs from the 1st to the
                            // 15th of the following month.
                            if (pParametros.FechaDesde.Day == 1)
                            {
                                // For example, 1 Mar 2024 to 15 Mar 2024 becomes 16 Mar 2024 to 31
                                // Mar 2024.
                                pParametros.FechaDesde = new DateTime(pParametros.FechaDesde.Year, pParametros.FechaDesde.Month, 16);
                                pParametros.FechaHasta = new DateTime(pParametros.FechaDesde.Year, pParametros.FechaDesde.Month, DateTime.DaysInMonth(pParametros.FechaDesde.Year, pParametros.FechaDesde.Month));
                            }
                            else
                            {
                                // AddMonths runs before the day is reset, so 16 Mar becomes 16 Apr
                                // and then 1 Apr. AddDays(14) then ends the new period on 15 Apr.
                                pParametros.FechaDesde = pParametros.FechaDesde.AddMonths(1);
                                pParametros.FechaDesde = new DateTime(pParametros.FechaDesde.Year, pParametros.FechaDesde.Month, 1);
                                pParametros.FechaHasta = pParametros.FechaDesde.AddDays(14);
                            }
                            break;
                        case 4://Semanal
                            // FechaDesde is taken from the old FechaHasta before FechaHasta is
                            // overwritten; reversing these two lines would skip a week. For
                            // example, an old period of 1–7 Jan gives 8–14 Jan.
                            pParametros.FechaDesde = pParametros.FechaHasta.AddDays(1);
                            pParametros.FechaHasta = pParametros.FechaHasta.AddDays(7);
                            break;
                        case 5://Bisemanal
                            // Follows the same pattern over fourteen days, so an old period of
                            // 1–14 Jan gives 15–28 Jan.
                            pParametros.FechaDesde = pParametros.FechaHasta.AddDays(1);
                            pParametros.FechaHasta = pParametros.FechaHasta.AddDays(14);
                            break;

                        // The dates stay as passed in, so the payroll type is updated with the
                        // same period again.
                        case 6://Manual (No Cambia el periodo)
                            break;
                    }
                    //Calcular Numero de planillas
                    _TipoPlanilla = new TTipoPlanilla(_Transaccion.Conexion);
                    // Process year and month come from the new FechaHasta, so a period spanning
                    // two months is filed under the month it ends in. For example, after 22–28 Dec
                    // 2023 a weekly payroll moves to 29 Dec 2023 – 4 Jan 2024, giving AnoProceso
                    // 2024 and MesProceso 1.
                    _TipoPlanilla.Cols.Empresa = pParametros.Empresa;
                    _TipoPlanilla.Cols.TipoPlanilla = pParametros.TipoPlanilla;
                    _TipoPlanilla.Cols.AnoProceso = pParametros.FechaHasta.Year;
                    _TipoPlanilla.Cols.MesProceso = pParametros.FechaHasta.Month;
                    _TipoPlanilla.Cols.FechaDesde = pParametros.FechaDesde;
                    _TipoPlanilla.Cols.FechaHasta = pParametros.FechaHasta;
                    // Stores the new period and process month on the payroll type. A failure here
                    // rolls back both the close and the audit trace written above.
                    if (!_TipoPlanilla.ModificarNumNomina())
                    {
                        _Transaccion.RollBack();
                        return (MsgError = _TipoPlanilla.MsgError);
                    }

                    //Guardar Auditoria
                    TRegTipoPlanilla Param = new TRegTipoPlanilla();
                    Param.Empresa = pParametros.Empresa;
                    Param.TipoPlanilla = pParametros.TipoPlanilla;
                    _TipoPlanilla.Cols.Empresa = pParametros.Empresa;
                    _TipoPlanilla.Cols.TipoPlanilla = pParametros.TipoPlanilla;
                    // ListKey is called after ModificarNumNomina, so the Descripcion and NumNomina
                    // used in the comment below are read after the type has been updated in this
                    // transaction.
                    _TipoPlanilla.ListKey();
                    _Auditoria = new TAuditoria(_Transaccion.Conexion);
                    _Auditoria.Cols.Empresa = pParametros.Empresa;
                    // Writes a second, free-text audit entry under movement CIERREPLANILLA, with a
                    // comment of the form Descripcion: NumNomina.
                    _Auditoria.Cols.Movimiento = "CIERREPLANILLA";
                    _Auditoria.Cols.Usuario = pParametros.Usuario_ID;
                    _Auditoria.Cols.Comentario = _TipoPlanilla.Cols.Descripcion + ": " + _TipoPlanilla.Cols.NumNomina;


                    if (!_Auditoria.Guardar())
                    {
                        _Transaccion.RollBack();
                        return (MsgError = _Auditoria.MsgError);
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return (MsgError = "Conexión inválida");

                }

                // Commit and close happen only on the success path, where MsgError is still empty.
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return MsgError;

            }
            catch (Exception Ex)
            {
                // Any exception undoes every step of both the close and the period change, is
                // logged with the method name, and its message is returned as the error text.
                _Transaccion.RollBack();
                Metodos.Save_Msg(this, Ex.Message, "GenerarCierrePlanilla ");
                return Ex.Message;
            }

        }
        /// <summary>
        /// Generates payroll journal entries in one transaction. When UltimaMes is set, it first
        /// looks up the existing entry for the month and year of FechaDesde. Only if that entry's
        /// Estado is P does it generate with SegundaPlanilla false and audit the result. It then
        /// always generates with SegundaPlanilla true and audits again, so with UltimaMes true and
        /// Estado P the component runs twice and two ASIENTOPLANILLA traces share one key. It
        /// returns an empty string on success.
        /// </summary>
        public string GenerarAsiento(string pConexion, TRegPlanilla pParametros)
        {
            try
            {
                bool EstadoApr = false;
                _Transaccion.BeginTransaction();
                string MsgError = "";
                if (ValidarConexion(pConexion))
                {
                    _Planilla = new TPlanillas(_Transaccion.Conexion);
                    _Planilla.Cols.Empresa = pParametros.Empresa;
                    _Planilla.Cols.TipoPlanilla = pParametros.TipoPlanilla;
                    _Planilla.Cols.Periodicidad = pParametros.Periodicidad;
                    _Planilla.Cols.NumNomina = pParametros.NumNomina;
                    _Planilla.Cols.FechaDesde = pParametros.FechaDesde;
                    _Planilla.Cols.FechaHasta = pParametros.FechaHasta;
                    // Without UltimaMes, the lookup and the first generation are skipped entirely.
                    if (pParametros.UltimaMes == true)
                    {
                        EstadoApr = true;
                        TRegAsiento TAsiento = new TRegAsiento();
                        // The lookup takes month and year from FechaDesde, not FechaHasta, so a
                        // period spanning two months is looked up under the month it starts in.
                        TAsiento = Asiento_Consulta(pConexion, pParametros.Empresa, pParametros.TipoPlanilla, pParametros.NumNomina, pParametros.FechaDesde.Month, pParametros.FechaDesde.Year);
                        // An empty MsgError means the lookup worked and Estado decides what
                        // happens next. Any message text aborts the whole method.
                        if (TAsiento.MsgError.Trim().Length == 0)
                            EstadoApr = (TAsiento.Estado == "P");
                        else
                        {
                            _Transaccion.RollBack();
                            return (MsgError = TAsiento.MsgError);
                        }

                        //Buscar si ya esta aprobada la planilla
                        if (EstadoApr == true)
                        {
                            // SegundaPlanilla is a setting on the shared _Planilla, so it must be
                            // set before each GenerarAsiento call; this call uses false and the
                            // one below uses true.
                            _Planilla.Cols.SegundaPlanilla = false;
                            if (!_Planilla.GenerarAsiento())
                            {
                                _Transaccion.RollBack();
                                return (MsgError = _Planilla.MsgError);
                            }

                            //Auditar y Guardar traza 
                            _Audit = new TAudit(_Transaccion.Conexion);
                            _Audit.Cols.Type = "I";
                            _Audit.Cols.TableName = "ASIENTOPLANILLA";
                            _Audit.Cols.PrimaryKeyField = "Empresa|TipoPlanilla|NumNomina";
                            _Audit.Cols.PrimaryKeyValue = pParametros.Empresa.ToString() + "|" + pParametros.TipoPlanilla.ToString() + "|" + pParametros.NumNomina.ToString();
                            _Audit.Cols.FieldName = String.Empty;
                            _Audit.Cols.OldValue = String.Empty;
                            _Audit.Cols.NewValue = String.Empty;
                            _Audit.Cols.Usuario_ID = pParametros.Usuario_ID;
                            _Audit.Cols.Module = pParametros.Modulo;
                            _Audit.Cols.EsProceso = true;

                            if (!_Audit.Guardar())
                            {
                                _Transaccion.RollBack();
                                return (MsgError = _Audit.MsgError);
                            }
                        } // Fin de EstadoApr == true

                    } // Fin de pParametros.UltimaMes == true
                    // Reached whether or not the first generation ran. It reuses the same
                    // _Planilla with its period fields and changes only SegundaPlanilla.
                    _Planilla.Cols.SegundaPlanilla = true;
                    if (!_Planilla.GenerarAsiento())
                    {
                        _Transaccion.RollBack();
                        return (MsgError = _Planilla.MsgError);
                    }

                    //Auditar y Guardar traza 
                    _Audit = new TAudit(_Transaccion.Conexion);
                    // Writes the trace for the SegundaPlanilla true run, keyed company|type|number
                    // like the earlier trace.
                    _Audit.Cols.Type = "I";
                    _Audit.Cols.TableName = "ASIENTOPLANILLA";
                    _Audit.Cols.PrimaryKeyField = "Empresa|TipoPlanilla|NumNomina";
                    _Audit.Cols.PrimaryKeyValue = pParametros.Empresa.ToString() + "|" + pParametros.TipoPlanilla.ToString() + "|" + pParametros.NumNomina.ToString();
                    _Audit.Cols.FieldName = String.Empty;
                    _Audit.Cols.OldValue = String.Empty;
                    _Audit.Cols.NewValue = String.Empty;
                    _Audit.Cols.Usuario_ID = pParametros.Usuario_ID;
                    _Audit.Cols.Module = pParametros.Modulo;
                    _Audit.Cols.EsProceso = true;

                    if (!_Audit.Guardar())
                    {
                        _Transaccion.RollBack();
                        return (MsgError = _Audit.MsgError);
                    }

                    //Guardar Auditoria
                    TRegTipoPlanilla Param = new TRegTipoPlanilla();
                    Param.Empresa = pParametros.Empresa;
                    Param.TipoPlanilla = pParametros.TipoPlanilla;
                    _TipoPlanilla = new TTipoPlanilla(_Transaccion.Conexion);
                    _TipoPlanilla.Cols.Empresa = pParametros.Empresa;
                    _TipoPlanilla.Cols.TipoPlanilla = pParametros.TipoPlanilla;
                    // Reads the payroll type's Descripcion and NumNomina for the audit comment;
                    // unlike the close, the type is not modified here.
                    _TipoPlanilla.ListKey();
                    _Auditoria = new TAuditoria(_Transaccion.Conexion);
                    _Auditoria.Cols.Empresa = pParametros.Empresa;
                    _Auditoria.Cols.Movimiento = "ASIENTOPLANILLA";
                    _Auditoria.Cols.Usuario = pParametros.Usuario_ID;
                    _Auditoria.Cols.Comentario = _TipoPlanilla.Cols.Descripcion + ": " + _TipoPlanilla.Cols.NumNomina;


                    if (!_Auditoria.Guardar())
                    {
                        _Transaccion.RollBack();
                        return (MsgError = _Auditoria.MsgError);
                    }

                } // Fin de ValidarConexion(pConexion) 
                else
                {
                    _Transaccion.RollBack();
                    return (MsgError = "Conexión inválida");
                }

                // Both generations and their traces become permanent only here; any earlier
                // failure has already rolled them all back.
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return MsgError;

            }
            catch (Exception Ex)
            {
                _Transaccion.RollBack();
                Metodos.Save_Msg(this, Ex.Message, "GenerarAsiento ");
                return Ex.Message;
            }

        } // Fin de GenerarAsiento
        /// <summary>
        /// Hands the whole TRegPLChequesGen record to TPLChequesGen and runs its generation inside
        /// a transaction, without writing an audit entry. It returns an empty string on success, or
        /// otherwise the component's error text.
        /// </summary>
        public string GenerarChequesPlanilla(string pConexion, TRegPLChequesGen pParametros)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string MsgError = "";
                if (ValidarConexion(pConexion))
                {
                    _PLChequesGen = new TPLChequesGen(_Transaccion.Conexion);
                    // The parameter record is assigned as Cols in one step rather than field by
                    // field, so every field the caller set reaches the component.
                    _PLChequesGen.Cols = pParametros;
                    if (!_PLChequesGen.GenerarChequesPlanilla())
                    {
                        _Transaccion.RollBack();
                        return (MsgError = _PLChequesGen.MsgError);

                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return (MsgError = "Conexión inválida");

                }

                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return MsgError;

            }
            catch (Exception Ex)
            {
                _Transaccion.RollBack();
                Metodos.Save_Msg(this, Ex.Message, "GenerarChequesPlanilla");
                return Ex.Message;
            }
        } // Fin de GenerarChequesPlanilla

        /// <summary>
        /// Has the same shape as GenerarChequesPlanilla, but for TPLNotasGen: one generation call,
        /// commit on success, and rollback with the component's MsgError on failure.
        /// </summary>
        public string GenerarNotasPlanilla(string pConexion, TRegPLNotasGen pParametros)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string MsgError = "";
                if (ValidarConexion(pConexion))
                {
                    _PLNotasGen = new TPLNotasGen(_Transaccion.Conexion);
                    _PLNotasGen.Cols = pParametros;
                    if (!_PLNotasGen.GenerarNotasPlanilla())
                    {
                        _Transaccion.RollBack();
                        return (MsgError = _PLNotasGen.MsgError);

                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return (MsgError = "Conexión inválida");

                }

                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return MsgError;

            }
            catch (Exception Ex)
            {
                _Transaccion.RollBack();
                Metodos.Save_Msg(this, Ex.Message, "GenerarNotasPlanilla ");
                return Ex.Message;
            }

        }  // Fin de GenerarNotasPlanilla

        /// <summary>
        /// Runs the journal validation for a company and returns its error list. On success it
        /// returns ColsListE as filled by the component. A failed validation, an invalid connection
        /// or an exception each produce a single TRegErrores whose MsgError holds the text.
        /// </summary>
        public List<TRegErrores> GenerarAsientoValidacion(string pConexion,int pEmpresa)
        {
            List<TRegErrores> _Listado = new List<TRegErrores>();
            try
            {
                // Unlike the process methods, no BeginTransaction is called here, and the
                // connection is closed once either branch has filled _Listado.
                if (ValidarConexion(pConexion))
                {
                    _Planilla = new TPlanillas(_Transaccion.Conexion);
                    _Planilla.Cols.Empresa = pEmpresa;
                    if (_Planilla.GenerarAsientoValidacion())
                    {
                        _Listado = _Planilla.ColsListE;
                    }
                    else
                    {
                        TRegErrores Param = new TRegErrores();
                        Param.MsgError = _Planilla.MsgError;
                        _Listado.Add(Param);
                    }
                }
                else
                {
                    TRegErrores Param = new TRegErrores();
                    Param.MsgError = "Conexión inválida";
                    _Listado.Add(Param);
                }

                _Transaccion.Conexion.Close();
                return _Listado;

            }
            catch (Exception Ex)
            {
                _Transaccion.RollBack();
                TRegErrores Param = new TRegErrores();
                Param.MsgError = Ex.Message;
                _Listado.Add(Param);
                Metodos.Save_Msg(this, Ex.Message, "GenerarAsientoValidarcion");
                return _Listado;
            }

        } // Fin de GenerarAsientoValidacion
        /// <summary>
        /// Calls TPlanillas.GenerarSicere for a company over FechaDesde to FechaHasta with the
        /// UltimaMes flag, then writes one audit trace. Both share the transaction, so a failed
        /// trace also undoes the generation, and success returns an empty string.
        /// </summary>
        public string GenerarSicere(string pConexion, TRegPlanilla pParametros)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string MsgError = "";
                if (ValidarConexion(pConexion))
                {
                    _Planilla = new TPlanillas(_Transaccion.Conexion);
                    _Planilla.Cols.Empresa = pParametros.Empresa;
                    _Planilla.Cols.FechaDesde = pParametros.FechaDesde;
                    _Planilla.Cols.FechaHasta = pParametros.FechaHasta;
                    _Planilla.Cols.UltimaMes = pParametros.UltimaMes;
                    if (!_Planilla.GenerarSicere())
                    {
                        _Transaccion.RollBack();
                        return (MsgError = _Planilla.MsgError);

                    }


                    //Auditar y Guardar traza 
                    _Audit = new TAudit(_Transaccion.Conexion);
                    _Audit.Cols.Type = "I";
                    _Audit.Cols.TableName = "GENSICERE";
                    _Audit.Cols.PrimaryKeyField = "Empresa|FecIni|FecFin|PrimeraVez";
                    // The key value joins company, both dates formatted as yyyyMMdd, and
                    // UltimaMes, which bool.ToString renders as True or False. For example,
                    // company 1 with 1 Mar 2024 to 31 Mar 2024 and UltimaMes true gives
                    // 1|20240301|20240331|True. The fourth slot, named PrimeraVez in
                    // PrimaryKeyField, holds UltimaMes.
                    _Audit.Cols.PrimaryKeyValue = pParametros.Empresa.ToString() + "|" + pParametros.FechaDesde.ToString("yyyyMMdd") + "|" + pParametros.FechaHasta.ToString("yyyyMMdd") + "|" + pParametros.UltimaMes;
                    _Audit.Cols.FieldName = String.Empty;
                    _Audit.Cols.OldValue = String.Empty;
                    _Audit.Cols.NewValue = String.Empty;
                    _Audit.Cols.Usuario_ID = pParametros.Usuario_ID;
                    _Audit.Cols.Module = pParametros.Modulo;
                    _Audit.Cols.EsProceso = true;

                    if (!_Audit.Guardar())
                    {
                        _Transaccion.RollBack();
                        return (MsgError = _Audit.MsgError);
                    }

                }
                else
                {
                    _Transaccion.RollBack();
                    return (MsgError = "Conexión inválida");

                }

                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return MsgError;

            }
            catch (Exception Ex)
            {
                _Transaccion.RollBack();
                Metodos.Save_Msg(this, Ex.Message, "GenerarSicere");
                return Ex.Message;
            }
        } // Fin de GenerarSicere

        /// <summary>
        /// Generates the severance advance for a company and payroll type on Fecha_Ejecucion. It
        /// then writes an ADELANTOCES trace through TAudit and a second entry through TAuditoria,
        /// all in one transaction, and returns an empty string on success.
        /// </summary>
        public string GenerarAdelantoCesantia(string pConexion, TRegPlanilla pParametros)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string MsgError = "";
                if (ValidarConexion(pConexion))
                {
                    _Planilla = new TPlanillas(_Transaccion.Conexion);
                    _Planilla.Cols.Empresa = pParametros.Empresa;
                    _Planilla.Cols.TipoPlanilla = pParametros.TipoPlanilla;
                    // Only company, payroll type and execution date reach the component; NumNomina
                    // is used below solely to build the audit key.
                    _Planilla.Cols.Fecha_Ejecucion = pParametros.Fecha_Ejecucion;
                    if (!_Planilla.GenerarAdelantoCesantia())
                    {
                        _Transaccion.RollBack();
                        return MsgError = _Planilla.MsgError;

                    }

                    //Auditar y Guardar traza 
                    _Audit = new TAudit(_Transaccion.Conexion);
                    _Audit.Cols.Type = "I";
                    _Audit.Cols.TableName = "ADELANTOCES";
                    _Audit.Cols.PrimaryKeyField = "Empresa|TipoPlanilla|NumNomina";
                    _Audit.Cols.PrimaryKeyValue = pParametros.Empresa.ToString() + "|" + pParametros.TipoPlanilla.ToString() + "|" + pParametros.NumNomina.ToString();
                    _Audit.Cols.FieldName = String.Empty;
                    _Audit.Cols.OldValue = String.Empty;
                    _Audit.Cols.NewValue = String.Empty;
                    _Audit.Cols.Usuario_ID = pParametros.Usuario_ID;
                    _Audit.Cols.Module = pParametros.Modulo;
                    _Audit.Cols.EsProceso = true;

                    if (!_Audit.Guardar())
                    {
                        _Transaccion.RollBack();
                        return (MsgError = _Audit.MsgError);
                    }

                    //Guardar Auditoria
                    TRegTipoPlanilla Param = new TRegTipoPlanilla();
                    Param.Empresa = pParametros.Empresa;
                    Param.TipoPlanilla = pParametros.TipoPlanilla;
                    _TipoPlanilla = new TTipoPlanilla(_Transaccion.Conexion);
                    _TipoPlanilla.Cols.Empresa = pParametros.Empresa;
                    _TipoPlanilla.Cols.TipoPlanilla = pParametros.TipoPlanilla;
                    // Loads the payroll type's Descripcion and NumNomina for the TAuditoria
                    // comment.
                    _TipoPlanilla.ListKey();
                    _Auditoria = new TAuditoria(_Transaccion.Conexion);
                    _Auditoria.Cols.Empresa = pParametros.Empresa;
                    _Auditoria.Cols.Movimiento = "ADELANTOCES";
                    _Auditoria.Cols.Usuario = pParametros.Usuario_ID;
                    _Auditoria.Cols.Comentario = _TipoPlanilla.Cols.Descripcion + ": " + _TipoPlanilla.Cols.NumNomina;


                    if (!_Auditoria.Guardar())
                    {
                        _Transaccion.RollBack();
                        return (MsgError = _Auditoria.MsgError);
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return (MsgError = "Conexión inválida");

                }

                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return MsgError;

            }
            catch (Exception Ex)
            {
                _Transaccion.RollBack();
                Metodos.Save_Msg(this, Ex.Message, "GenerarAdelantoCesantia");
                return Ex.Message;
            }
        }  // Fin de GenerarAdelantoCesantia

        /// <summary>
        /// Returns, as text, the average salary that TPlanillas computes for one employee, payroll
        /// type, movement type and number of months. The same string can carry the number, Conexión
        /// inválida or an exception message, so a caller must tell a result from an error by its
        /// content. The call is wrapped in a transaction that is committed on success.
        /// </summary>
        public string ObtenerSalarioPromedioPorMesYTipoMov(string pConexion, int Empresa, int Empleado, int TipoPlanilla, string TipoMovimiento, int CantidadMeses)     
        {
            try
            {
                _Transaccion.BeginTransaction();
                string Resultado = "";
                if (ValidarConexion(pConexion))
                {
                    _Planilla = new TPlanillas(_Transaccion.Conexion);
                    // The numeric result is converted to text here, and nothing else runs inside
                    // the transaction before the commit.
                    Resultado = _Planilla.ObtenerSalarioPromedioPorMesYTipoMov(Empresa,Empleado,TipoPlanilla,TipoMovimiento,CantidadMeses).ToString();
                }
                else
                {
                    _Transaccion.RollBack();
                    return (Resultado = "Conexión inválida");
                }

                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return Resultado;

            }
            catch (Exception Ex)
            {
                _Transaccion.RollBack();
                Metodos.Save_Msg(this, Ex.Message, "ObtenerSalarioPromedioPorMesYTipoMov");
                return Ex.Message;
            }

        } // Fin de ObtenerSalarioPromedioPorMesYTipoMov

        /// <summary>
        /// Lists a company's work schedules, passing All through to THorarioMarcas.Listar. It
        /// returns ColsList on success. A failed listing, an invalid connection or an exception
        /// each return a single TRegHorarioMarcas carrying MsgError, so callers should check
        /// MsgError before treating entries as schedules.
        /// </summary>
        public List<TRegHorarioMarcas> HorarioMarcas_Listar(string pConexion, int pEmpresa, bool All)
        {
            List<TRegHorarioMarcas> _Listado = new List<TRegHorarioMarcas>();
            try
            {
                if (ValidarConexion(pConexion))
                {
                    _HorarioMarcas = new THorarioMarcas(_Transaccion.Conexion);
                    _HorarioMarcas.Cols.Empresa = pEmpresa;
                    if (_HorarioMarcas.Listar(All))
                    {
                        _Listado = _HorarioMarcas.ColsList;
                    }
                    else
                    {
                        TRegHorarioMarcas Param = new TRegHorarioMarcas();
                        Param.MsgError = _HorarioMarcas.MsgError;
                        _Listado.Add(Param);
                    }
                }
                else
                {
                    TRegHorarioMarcas Param = new TRegHorarioMarcas();
                    Param.MsgError = "Conexión inválida";
                    _Listado.Add(Param);
                }

                _Transaccion.Conexion.Close();
                return _Listado;

            }
            catch (Exception Ex)
            {
                _Transaccion.RollBack();
                TRegHorarioMarcas Param = new TRegHorarioMarcas();
                Param.MsgError = Ex.Message;
                _Listado.Add(Param);
                Metodos.Save_Msg(this, Ex.Message, "Horario_Listar ");
                return _Listado;
            }
        }

        /// <summary>
        /// Follows the same result rules as HorarioMarcas_Listar, but filters through
        /// ListarUbicacion by area and department. Errors are logged under the name Horario_Listar,
        /// as in the plain listing.
        /// </summary>
        public List<TRegHorarioMarcas> HorarioMarcas_UbicacionListar(string pConexion, int pEmpresa, int pArea, int pDepto)
        {
            List<TRegHorarioMarcas> _Listado = new List<TRegHorarioMarcas>();
            try
            {
                if (ValidarConexion(pConexion))
                {
                    _HorarioMarcas = new THorarioMarcas(_Transaccion.Conexion);
                    _HorarioMarcas.Cols.Empresa = pEmpresa;
                    if (_HorarioMarcas.ListarUbicacion(pArea,pDepto))
                    {
                        _Listado = _HorarioMarcas.ColsList;
                    }
                    else
                    {
                        TRegHorarioMarcas Param = new TRegHorarioMarcas();
                        Param.MsgError = _HorarioMarcas.MsgError;
                        _Listado.Add(Param);
                    }
                }
                else
                {
                    TRegHorarioMarcas Param = new TRegHorarioMarcas();
                    Param.MsgError = "Conexión inválida";
                    _Listado.Add(Param);
                }

                _Transaccion.Conexion.Close();
                return _Listado;

            }
            catch (Exception Ex)
            {
                _Transaccion.RollBack();
                TRegHorarioMarcas Param = new TRegHorarioMarcas();
                Param.MsgError = Ex.Message;
                _Listado.Add(Param);
                Metodos.Save_Msg(this, Ex.Message, "Horario_Listar ");
                return _Listado;
            }
        }

        /// <summary>
        /// Creates a schedule header and its detail rows in one transaction. Guardar returns the
        /// new HorarioID through mHorarioID, and the detail insert uses that ID, so the header must
        /// be saved first. Unlike the other writing methods here, success returns the text Proceso
        /// Exitoso rather than an empty string.
        /// </summary>
        public string HorarioMarcas_Guardar(string pConexion, TRegHorarioMarcas pHorarios)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string MsgError = "";
                if (ValidarConexion(pConexion))
                {
                    _HorarioMarcas = new THorarioMarcas(_Transaccion.Conexion);
                    _HorarioMarcasDeta = new THorarioMarcasDeta(_Transaccion.Conexion);
                    _HorarioMarcas.Cols = pHorarios;
                    // Starts at 0 and is set by Guardar; the detail rows are inserted under
                    // whatever value it holds after a successful save.
                    int mHorarioID = 0;
                    if (!_HorarioMarcas.Guardar(out mHorarioID))
                    {
                        _Transaccion.RollBack();
                        return (MsgError = _HorarioMarcas.MsgError);
                    }

                    // The caller's Detalle list becomes the rows to insert, while Insertar
                    // receives the company and the new ID as separate arguments.
                    _HorarioMarcasDeta.ColsList = pHorarios.Detalle;
                    if (!_HorarioMarcasDeta.Insertar(pHorarios.Empresa, mHorarioID))
                    {
                        _Transaccion.RollBack();
                        return (MsgError = _HorarioMarcasDeta.MsgError);
                    }
                    MsgError = "Proceso Exitoso";

                }
                else
                {
                    _Transaccion.RollBack();
                    return (MsgError = "Conexión inválida");

                }
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return MsgError;
            }
            catch (Exception Ex)
            {
                _Transaccion.RollBack();
                Metodos.Save_Msg(this, Ex.Message, "Horario_Guardar ");
                return Ex.Message;
            }
        } // Fin de HorarioMarcas_Guardar

        /// <summary>
        /// Updates a schedule header and replaces its detail. All existing detail rows for the
        /// company and HorarioID are deleted, then pHorarios.Detalle is inserted again. Since the
        /// delete and the insert share the transaction, a failed insert restores the old detail on
        /// rollback, and success returns an empty string.
        /// </summary>
        public string HorarioMarcas_Modificar(string pConexion, TRegHorarioMarcas pHorarios)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string MsgError = "";
                if (ValidarConexion(pConexion))
                {
                    _HorarioMarcas = new THorarioMarcas(_Transaccion.Conexion);
                    _HorarioMarcasDeta = new THorarioMarcasDeta(_Transaccion.Conexion);
                    _HorarioMarcas.Cols = pHorarios;
                    if (!_HorarioMarcas.Modificar())
                    {
                        _Transaccion.RollBack();
                        return (MsgError = _HorarioMarcas.MsgError);
                    }
                    // Detalle is loaded before the delete because Eliminar takes its key as
                    // arguments, and the list is only used afterwards by Insertar.
                    _HorarioMarcasDeta.ColsList = pHorarios.Detalle;
                    //Primero eliminar
                    if (_HorarioMarcasDeta.Eliminar(pHorarios.Empresa, pHorarios.HorarioID))
                    {
                        //Cargar Detalle
                        if (!_HorarioMarcasDeta.Insertar(pHorarios.Empresa, pHorarios.HorarioID))
                        {
                            _Transaccion.RollBack();
                            return (MsgError = _HorarioMarcasDeta.MsgError);
                        }
                    }
                    else
                    {
                        // A failed delete returns this fixed text rather than the detail
                        // component's MsgError.
                        _Transaccion.RollBack();
                        return (MsgError = "Error al eliminar detalle");
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return (MsgError = "Conexión inválida");

                }

                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return MsgError;
            }
            catch (Exception Ex)
            {
                _Transaccion.RollBack();
                Metodos.Save_Msg(this, Ex.Message, "Horario_Modificar ");
                return Ex.Message;
            }
        }

        /// <summary>
        /// Deletes a schedule in one transaction: the detail rows for the company and HorarioID
        /// first, then the header. If the header delete fails, the rollback brings the removed
        /// detail rows back, and success returns an empty string.
        /// </summary>
        public string HorarioMarcas_Eliminar(string pConexion, int pEmpresa, int pHorarioID)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string MsgError = "";
                if (ValidarConexion(pConexion))
                {
                    _HorarioMarcas = new THorarioMarcas(_Transaccion.Conexion);
                    _HorarioMarcasDeta = new THorarioMarcasDeta(_Transaccion.Conexion);
                    // The header component gets its key through Cols, while the detail component
                    // takes the same key as arguments.
                    _HorarioMarcas.Cols.HorarioID = pHorarioID;
                    _HorarioMarcas.Cols.Empresa = pEmpresa;

                    //Eliminar Detalle
                    if (!_HorarioMarcasDeta.Eliminar(pEmpresa, pHorarioID))
                    {
                        _Transaccion.RollBack();
                        return (MsgError = _HorarioMarcasDeta.MsgError);
                    }
                    //Eliminar Encabezado
                    if (!_HorarioMarcas.Eliminar())
                    {
                        _Transaccion.RollBack();
                        return (MsgError = _HorarioMarcas.MsgError);

                    }

                }
                else
                {
                    _Transaccion.RollBack();
                    return (MsgError = "Conexión inválida");

                }

                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return MsgError;

            }
            catch (Exception Ex)
            {
                _Transaccion.RollBack();
                Metodos.Save_Msg(this, Ex.Message, "Horario_Eliminar ");
                return Ex.Message;
            }
        }

        /// <summary>
        /// Lists the detail rows of one schedule by company and HorarioID. It returns ColsList on
        /// success, or a single entry carrying MsgError on failure, invalid connection or
        /// exception.
        /// </summary>
        public List<TRegHorarioMarcasDetalle> HorarioMarcasDeta_Listar(string pConexion, int pEmpresa, int pHorarioID)
        {
            List<TRegHorarioMarcasDetalle> _Listado = new List<TRegHorarioMarcasDetalle>();
            try
            {
                if (ValidarConexion(pConexion))
                {
                    _HorarioMarcasDeta = new THorarioMarcasDeta(_Transaccion.Conexion);
                    if (_HorarioMarcasDeta.ListByKey(pEmpresa, pHorarioID))
                    {
                        _Listado = _HorarioMarcasDeta.ColsList;
                    }
                    else
                    {
                        TRegHorarioMarcasDetalle Param = new TRegHorarioMarcasDetalle();
                        Param.MsgError = _HorarioMarcasDeta.MsgError;
                        _Listado.Add(Param);
                    }
                }
                else
                {
                    TRegHorarioMarcasDetalle Param = new TRegHorarioMarcasDetalle();
                    Param.MsgError = "Conexión inválida";
                    _Listado.Add(Param);
                }

                _Transaccion.Conexion.Close();
                return _Listado;

            }
            catch (Exception Ex)
            {
                _Transaccion.RollBack();
                TRegHorarioMarcasDetalle Param = new TRegHorarioMarcasDetalle();
                Param.MsgError = Ex.Message;
                _Listado.Add(Param);
                Metodos.Save_Msg(this, Ex.Message, "Horario_Listar ");
                return _Listado;
            }
        } // Fin de HorarioMarcasDeta_Listar

    }
}
