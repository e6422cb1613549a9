/*
 * Handles the employee-related operations of the payroll business layer: category, salary and
 * ReportarA updates, vacations, salary calculations and lookups, plus employee images,
 * distribution rows and location rows. Each public method takes a connection string and checks it
 * with ValidarConexion. It then builds a fresh data-access object (TEmpleado, TDetalleAccion,
 * TEmpleadoImagen, TEmpleadosDistribucion or TEmpleadosUbicacion) on the shared
 * _Transaccion.Conexion, stores it in an instance field and calls one operation on it. Write
 * methods wrap that call in BeginTransaction, RollBack on failure, and Commit followed by Close on
 * success, while most lookups skip the transaction and just close the connection. Failures come
 * back as returned text or as MsgError on the returned record, and exceptions are also logged
 * through Metodos.Save_Msg under a label.
 */
using System;
using WELVAVEX.AccesoTablas;
using Welvavex.Parametros;
using WELVAVEX.Mensajes;
using WELVAVEX.Planillas;
using System.Collections.Generic;

namespace WELVAVEX.ControlBusiness
{
    public partial class TPlanilla : TControlBusiness
    {
        /// <summary>
        /// Every write method follows one pattern: begin a transaction, validate the connection,
        /// run the operation, roll back and return the message on any failure, and commit only
        /// after success. The returned string is either a result or an error text.
        /// </summary>
        public string Empleados_CambiarCategoria(string pConexion, TRegEmpleado pEmpleados)
        {
            // BeginTransaction sits inside the try, so an exception thrown while starting the
            // transaction still reaches the catch below, which logs it and returns its message.
            try
            {
                _Transaccion.BeginTransaction();
                // retorno starts empty and is replaced only by an error message or, on success, by
                // the employee number.
                string retorno = "";
                if (ValidarConexion(pConexion))
                {
                    // A new TEmpleado is built on the transaction's connection for every call and
                    // kept in the _Empleado field, replacing whatever object an earlier call left
                    // there. CambiarCategoria takes no arguments, so the record attached to cols
                    // is the input it works on.
                    _Empleado = new TEmpleado(_Transaccion.Conexion);
                    _Empleado.cols = pEmpleados;
                    if (!_Empleado.CambiarCategoria())
                    {
                        // Rolling back before returning keeps the failed category change from
                        // being written, and the caller receives the MsgError text that TEmpleado
                        // set.
                        _Transaccion.RollBack();
                        return retorno = _Empleado.MsgError;
                    }
                    // On success the employee number held on cols is returned as text.
                    retorno = _Empleado.cols.Empleado.ToString();
                }
                else
                {
                    _Transaccion.RollBack();
                    // An invalid connection string also rolls back the transaction begun above and
                    // returns the fixed text "Conexión inválida" instead of a number.
                    return retorno = "Conexión inválida";
                }
                // Commit is reached only after the operation reported success, and the connection
                // is closed only after the commit.
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return retorno;
            }
            catch (Exception ex)
            {
                // Any exception, including one from Commit or Close, lands here: the transaction
                // is rolled back, the message is recorded through Metodos.Save_Msg with a label,
                // and the raw exception text becomes the return value.
                _Transaccion.RollBack();
                Metodos.Save_Msg(this, ex.Message, "Empleados_CambiarCategoria");
                return ex.Message;
            }
        }

        /// <summary>
        /// Follows the same flow as Empleados_CambiarCategoria, with ActualizarSalario as the
        /// operation. The caller's record is attached to cols, and the method returns the employee
        /// number on success or MsgError or the exception text otherwise.
        /// </summary>
        public string Empleados_ActualizarSalario(string pConexion, TRegEmpleado pEmpleados)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string retorno = "";
                if (ValidarConexion(pConexion))
                {
                    _Empleado = new TEmpleado(_Transaccion.Conexion);
                    _Empleado.cols = pEmpleados;
                    // ActualizarSalario takes no arguments and works from the record assigned to
                    // cols just above, so that assignment must stay before this call.
                    if (!_Empleado.ActualizarSalario())
                    {
                        _Transaccion.RollBack();
                        return retorno = _Empleado.MsgError;
                    }
                    // The employee number is read back from cols after the update, so whatever
                    // ActualizarSalario leaves in cols.Empleado is what the caller receives. For
                    // example, a record for employee 125 yields "125".
                    retorno = _Empleado.cols.Empleado.ToString();
                }
                else
                {
                    _Transaccion.RollBack();
                    return retorno = "Conexión inválida";
                }
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return retorno;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                Metodos.Save_Msg(this, ex.Message, "Empleados_ActualizarSalario");
                return ex.Message;
            }
        }

        /// <summary>
        /// Updates ReportarA for a company through TEmpleado.ActualizarReportarA, passing the two
        /// integers straight through. Unlike the two methods above, no caller record is attached to
        /// cols first.
        /// </summary>
        public string Empleados_ActualizarReportarA(string pConexion, int Empresa, int ReportarA)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string retorno = "";
                if (ValidarConexion(pConexion))
                {
                    _Empleado = new TEmpleado(_Transaccion.Conexion);
                    // A false result rolls back the transaction and returns TEmpleado's MsgError,
                    // so any partial update made by ActualizarReportarA is undone.
                    if (!_Empleado.ActualizarReportarA(Empresa, ReportarA))
                    {
                        _Transaccion.RollBack();
                        return retorno = _Empleado.MsgError;
                    }
                    // cols is never assigned here, so the returned employee number is whatever
                    // TEmpleado holds after ActualizarReportarA.
                    retorno = _Empleado.cols.Empleado.ToString();
                }
                else
                {
                    _Transaccion.RollBack();
                    return retorno = "Conexión inválida";
                }
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return retorno;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                Metodos.Save_Msg(this, ex.Message, "Empleados_ActualizarReportarA");
                return ex.Message;
            }
        }

        /// <summary>
        /// Applies a vacation action through TDetalleAccion rather than TEmpleado, forwarding every
        /// argument unchanged inside one transaction.
        /// </summary>
        public string Empleados_AplicarVacaciones(string pConexion, int Empresa, int Empleado, string Comentario, decimal SalDia, int DiasNoLab, int DiasVaca, string TAP_Vacaciones, decimal Dias, string Desde, string Hasta, int NumeroAP, int idDetalleAP)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string retorno = "";
                if (ValidarConexion(pConexion))
                {
                    // A new TDetalleAccion on the transaction's connection is kept in
                    // _DetalleAccion. All twelve values are forwarded by position, so their order
                    // here must match the parameter order of AplicarVacaciones. Desde and Hasta
                    // are passed on as strings without being parsed here.
                    _DetalleAccion = new TDetalleAccion(_Transaccion.Conexion);
                    if (!_DetalleAccion.AplicarVacaciones(Empresa,Empleado,Comentario, SalDia,DiasNoLab,DiasVaca,TAP_Vacaciones, Dias,Desde,Hasta,NumeroAP,idDetalleAP))
                    {
                        // Rolling back here undoes whatever AplicarVacaciones wrote before it
                        // failed, because all of its work ran inside the transaction begun at the
                        // top.
                        _Transaccion.RollBack();
                        return retorno = _DetalleAccion.MsgError;
                    }
                   
                }
                else
                {
                    _Transaccion.RollBack();
                    return retorno = "Conexión inválida";
                }
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                // On success this returns an empty string; any non-empty result is an error.
                return retorno;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                Metodos.Save_Msg(this, ex.Message, "Empleados_AplicarVacaciones");
                return ex.Message;
            }
        }

        /// <summary>
        /// Runs TEmpleado.CalsularSalario for one employee up to FechaHasta inside a transaction.
        /// </summary>
        public string Empleados_CalcularSalario(string pConexion, int Empresa, int Empleado, DateTime FechaHasta)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string retorno = "";
                if (ValidarConexion(pConexion))
                {
                    _Empleado = new TEmpleado(_Transaccion.Conexion);
                    // Empresa, Empleado and FechaHasta are forwarded unchanged, and nothing is
                    // attached to cols beforehand.
                    if (!_Empleado.CalsularSalario(Empresa,Empleado,FechaHasta))
                    {
                        _Transaccion.RollBack();
                        return retorno = _Empleado.MsgError;
                    }

                }
                else
                {
                    // An invalid connection rolls back the empty transaction and returns the fixed
                    // text, which a caller can tell apart from the empty success result.
                    _Transaccion.RollBack();
                    return retorno = "Conexión inválida";
                }
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                // The salary calculation returns an empty string on success; results stay in
                // storage inside the committed transaction.
                return retorno;
            }
            catch (Exception ex)
            {
                // Exceptions roll back any partial calculation, so nothing from a failed run is
                // committed.
                _Transaccion.RollBack();
                Metodos.Save_Msg(this, ex.Message, "Empleados_CalcularSalario");
                return ex.Message;
            }
        }

        /// <summary>
        /// Returns the Bono14 amount for one employee over the years pAnoIni to pAnoFin as text, or
        /// an error text when the connection is invalid or an exception occurs.
        /// </summary>
        public string Empleados_ConsultarBono14(string pConexion, int Empresa, int Empleado, int pAnoIni, int pAnoFin)
        {
            try
            {
                _Transaccion.BeginTransaction();
                if (ValidarConexion(pConexion))
                {
                    _Empleado = new TEmpleado(_Transaccion.Conexion);
                    // The lookup runs inside the transaction begun above; closing the connection
                    // afterwards ends that read-only transaction. The amount is returned as text,
                    // so callers tell it apart from an error message only by its content.
                    decimal MontoBono = _Empleado.ConsultarBono14(Empresa, Empleado, pAnoIni, pAnoFin);
                    _Transaccion.Conexion.Close();
                    // decimal.ToString() follows the current culture, so an amount of 1500.5
                    // becomes "1500.5" under a culture using a point and "1500,5" under one using
                    // a comma. Callers that parse the text need the same culture.
                    return MontoBono.ToString();
                }
                else
                {
                    _Transaccion.RollBack();
                    // On an invalid connection the transaction begun above is rolled back before
                    // the fixed text is returned.
                    return "Conexión inválida";
                }
               
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                // The log entry here carries the name "Empleados_CalcularSalario", so entries from
                // this method are recorded under that name.
                Metodos.Save_Msg(this, ex.Message, "Empleados_CalcularSalario");
                return ex.Message;
            }
        }

        /// <summary>
        /// Read-only lookup: no transaction is begun, yet the catch still calls RollBack. On
        /// failure the returned record is empty apart from MsgError.
        /// </summary>
        public TRegEmpleado Empleados_SalarioPorDia(string pConexion, int Empresa, int Empleado, int TipoPlanilla)
        {
            // retorno is created up front so that the invalid-connection and exception paths still
            // return a record, with only MsgError set.
            TRegEmpleado retorno = new TRegEmpleado();
            try
            {
                if (ValidarConexion(pConexion))
                {
                    _Empleado = new TEmpleado(_Transaccion.Conexion);
                    // On success the record held in _Empleado.cols after ConsultarSalarioPorDia is
                    // returned. On failure only MsgError is copied onto the fresh record, so its
                    // other fields keep their defaults.
                    if (_Empleado.ConsultarSalarioPorDia(Empresa, Empleado, TipoPlanilla))
                    {
                        retorno = _Empleado.cols;
                    }
                    else
                    {
                        retorno.MsgError = _Empleado.MsgError;
                    }
                }
                else
                {
                    retorno.MsgError = "Conexión inválida";
                }
                // Close sits after the if/else, so it runs for a valid and an invalid connection
                // alike.
                _Transaccion.Conexion.Close();
                return retorno;
                }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                retorno.MsgError = ex.Message;
                Metodos.Save_Msg(this, ex.Message, "Empleados_SalarioPorDia");
                return retorno;
            }
        }

        /// <summary>
        /// Returns 0 both when the connection is invalid and when an exception occurs, so a zero
        /// result does not distinguish "no positions" from a failure; the error is only logged.
        /// </summary>
        public int Empleados_ConsultarPlazas(string pConexion, int Empresa, int Area, int Depto,int Seccion, int Oficina)
        {
            int Plazas = 0; 
            try
            {
                if (ValidarConexion(pConexion))
                {
                    _Empleado = new TEmpleado(_Transaccion.Conexion);
                    // Empresa, Area, Depto, Seccion and Oficina go straight to ConsultaPlazas, and
                    // its integer result is returned unchanged. No transaction is begun.
                    Plazas=_Empleado.ConsultaPlazas(Empresa,Area,Depto,Seccion,Oficina);
                }

                // Close is outside the if, so it runs whether or not the connection was valid.
                _Transaccion.Conexion.Close();
              
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                Metodos.Save_Msg(this, ex.Message, "Empleados_ConsultarPlazas");
            }
            // The return sits after the try/catch, so an exception yields whatever Plazas held
            // when it was thrown: 0 if ConsultaPlazas had not yet returned, or the count if the
            // exception came from Close.
            return Plazas;
        }

        /// <summary>
        /// Overload without a connection check: it runs TieneEmpleadosACargo directly on the
        /// current transaction. An empty string means the check passed; any other text is the error
        /// message.
        /// </summary>
        public string Empleados_TieneEmpleadosACargo(int pEmpresa, int pEmpleado)
        {
            try
            {
                // This overload takes no connection string, so it works on whatever connection
                // _Transaccion currently holds.
                _Transaccion.BeginTransaction();
                string retorno = "";
                _Empleado = new TEmpleado(_Transaccion.Conexion);
                if (! _Empleado.TieneEmpleadosACargo(pEmpresa, pEmpleado))
                {
                    _Transaccion.RollBack();
                    return retorno = _Empleado.MsgError;
                }
                retorno = "";
                // Commit and Close are reached only when TieneEmpleadosACargo returned true. A
                // false result rolls back and returns MsgError instead.
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return retorno;
            }
            catch (Exception ex)
            {
                // An exception rolls back the transaction begun above and returns the exception
                // text, which callers read as a failed check because it is not empty.
                _Transaccion.RollBack();
                // The log entry here carries the name "Empleados_CambiarEstado" rather than this
                // method's name.
                Metodos.Save_Msg(this, ex.Message, "Empleados_CambiarEstado");
                return ex.Message;
            }
        }

        /// <summary>
        /// Overload that validates the connection first and opens no transaction. An empty string
        /// means the check passed; on failure the connection is left open because the early return
        /// skips Close.
        /// </summary>
        public string Empleados_TieneEmpleadosACargo(string pConexion, int pEmpresa, int pEmpleado)
        {
            string retorno = "";
            try
            {
                if (ValidarConexion(pConexion))
                {
                    _Empleado = new TEmpleado(_Transaccion.Conexion);
                    if (!_Empleado.TieneEmpleadosACargo(pEmpresa, pEmpleado))
                    {
                        return retorno = _Empleado.MsgError;
                    }
                    retorno = "";
                }
                else
                {
                    // The invalid-connection branch does not return early. It falls through to
                    // Close and then returns the fixed text.
                    retorno = "Conexión inválida";
                }
                _Transaccion.Conexion.Close();
                return retorno;
            }
            catch (Exception ex)
            {
                // No RollBack is called here, since this overload never calls BeginTransaction.
                Metodos.Save_Msg(this, ex.Message, "Empleados_TieneEmpleadosACargo");
                return ex.Message;
            }
        }

        /// <summary>
        /// Commit runs whenever the connection is valid, even when ConsultarPromerio50Semanas
        /// reports failure; the outcome travels in MsgError of the returned record, not in a
        /// rollback.
        /// </summary>
        public TRegEmpleado ObtenerPromedio50Semanas(string pConexion, int Empresa, int Empleado, int CantidadDias, DateTime FechaHasta, bool Resultado, int MonedaExtranjera,decimal TipoCambio)
        {
            // The fresh record is what the invalid-connection and exception paths return, carrying
            // only MsgError.
            TRegEmpleado retorno = new TRegEmpleado();
            try
            {
                _Transaccion.BeginTransaction();
                if (ValidarConexion(pConexion))
                {
                    _Empleado = new TEmpleado(_Transaccion.Conexion);
                    // All seven values after the connection string are forwarded unchanged. On
                    // success the record in _Empleado.cols takes the place of the fresh one.
                    if (_Empleado.ConsultarPromerio50Semanas(Empresa, Empleado, CantidadDias, FechaHasta, Resultado, MonedaExtranjera, TipoCambio))
                    {
                        retorno = _Empleado.cols;
                    }
                    else
                    {
                        retorno.MsgError = _Empleado.MsgError;
                    }
                    _Transaccion.Commit();
                    _Transaccion.Conexion.Close();
                }
                else
                {
                    _Transaccion.RollBack();
                    retorno.MsgError = "Conexión inválida";
                }
                // Only the valid-connection branch commits and closes the connection. The invalid
                // branch rolls back and reaches this return with the connection still as it was.
                return retorno;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                Metodos.Save_Msg(this, ex.Message, "ObtenerPromedio50Semanas");
                retorno.MsgError = ex.Message;
                return retorno;
            }
        }


        /// <summary>
        /// The first TEmpleadoImagen is created before validation and replaced inside the valid
        /// branch. When ListKey finds nothing, an empty record with no MsgError is returned, so
        /// callers cannot tell "not found" from success.
        /// </summary>
        public TRegEmpleadoImagen EmpleadoImagen_Consulta(string pConexion, int pEmpresa, int pEmpleado)
        {
            // The fresh record is returned unchanged when ListKey finds nothing, so its fields
            // keep their defaults.
            TRegEmpleadoImagen retorno = new TRegEmpleadoImagen();
            try
            {
                _EmpleadoImagen = new TEmpleadoImagen(_Transaccion.Conexion);
                if (ValidarConexion(pConexion))
                {
                    _EmpleadoImagen = new TEmpleadoImagen(_Transaccion.Conexion);
                    _EmpleadoImagen.Cols.Empresa = pEmpresa;
                    _EmpleadoImagen.Cols.Empleado = pEmpleado;
                    // Empresa and Empleado must be set on Cols before ListKey, which reads its key
                    // from them.
                    if (_EmpleadoImagen.ListKey())
                    {
                        // On a hit, Cols, keyed by the Empresa and Empleado set above, is returned
                        // as the result.
                        retorno = _EmpleadoImagen.Cols;
                    }
                }
                else
                {
                    retorno = new TRegEmpleadoImagen { MsgError = "Conexión inválida" };
                }
                // Close runs for the found, not-found and invalid-connection outcomes alike.
                _Transaccion.Conexion.Close();
                return retorno;
            }
            catch (Exception ex)
            {
                // The catch builds a new record instead of reusing retorno, so any data already
                // obtained is dropped and only MsgError is returned. No RollBack is called because
                // this lookup begins no transaction.
                retorno = new TRegEmpleadoImagen { MsgError = ex.Message };
                Metodos.Save_Msg(this, ex.Message, "EmpleadoImagen_Consulta ");
                return retorno;
            }
        }

        /// <summary>
        /// On failure the list holds a single record carrying MsgError instead of data, so callers
        /// must check the first element's MsgError before treating entries as images.
        /// </summary>
        public List<TRegEmpleadoImagen> EmpleadoImagen_Listar(string pConexion, ParamFilter pParam)
        {
            // retorno starts as an empty list. It is replaced by ColsList on success, or gets one
            // error record appended on failure or on an invalid connection.
            List<TRegEmpleadoImagen> retorno = new List<TRegEmpleadoImagen>();
            try
            {
                if (ValidarConexion(pConexion))
                {
                    _EmpleadoImagen = new TEmpleadoImagen(_Transaccion.Conexion);
                    // pParam is passed to Listar untouched, so the filter is entirely the
                    // caller's.
                    if (_EmpleadoImagen.Listar(pParam))
                    {
                        retorno = _EmpleadoImagen.ColsList;
                    }
                    else
                    {
                        retorno.Add(new TRegEmpleadoImagen { MsgError = _EmpleadoImagen.MsgError });
                    }
                }
                else
                {
                    retorno.Add(new TRegEmpleadoImagen { MsgError = "Conexión inválida" });
                }
                // Close runs on every path that does not throw, including the error-record paths.
                _Transaccion.Conexion.Close();
                return retorno;
            }
            catch (Exception ex)
            {
                // If the exception comes from Close after Listar succeeded, retorno already refers
                // to ColsList, so the error record is appended after the real rows instead of
                // standing alone.
                _Transaccion.RollBack();
                retorno.Add(new TRegEmpleadoImagen { MsgError = ex.Message });
                Metodos.Save_Msg(this, ex.Message, "EmpleadoImagen_Listar ");
                return retorno;
            }
        }

        /// <summary>
        /// The caller's record becomes Cols and Guardar writes it inside the transaction begun
        /// here. A false result or an exception rolls the write back.
        /// </summary>
        public string EmpleadoImagen_Guardar(string pConexion, TRegEmpleadoImagen pEmpleadoImagen)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string retorno = "";
                if (ValidarConexion(pConexion))
                {
                    _EmpleadoImagen = new TEmpleadoImagen(_Transaccion.Conexion);
                    // Guardar takes no arguments, so Cols must hold the complete record before the
                    // call.
                    _EmpleadoImagen.Cols = pEmpleadoImagen;
                    if (!_EmpleadoImagen.Guardar())
                    {
                        _Transaccion.RollBack();
                        return retorno = _EmpleadoImagen.MsgError;
                    }
                    // On success the method returns the Consecutivo held on Cols after Guardar; on
                    // failure it returns the error text, so both outcomes share the string return.
                    retorno = _EmpleadoImagen.Cols.Consecutivo.ToString();
                }
                else
                {
                    _Transaccion.RollBack();
                    return retorno = "Conexión inválida";
                }
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return retorno;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                Metodos.Save_Msg(this, ex.Message, "EmpleadoImagen_Guardar ");
                return ex.Message;
            }
        }
        /// <summary>
        /// Both Eliminar and Guardar run on the record supplied by the caller, so the keys in that
        /// record decide which image row is removed and which one is written.
        /// </summary>
        public string EmpleadoImagen_GuardarImagen(string pConexion, TRegEmpleadoImagen pEmpleadoImagen)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string retorno = "";
                if (ValidarConexion(pConexion))
                {
                    _EmpleadoImagen = new TEmpleadoImagen(_Transaccion.Conexion);
                    _EmpleadoImagen.Cols = pEmpleadoImagen;

                    // The old image row is deleted before the new one is saved, both inside one
                    // transaction, so a failed save rolls the delete back and the previous image
                    // stays in place.
                    if (!_EmpleadoImagen.Eliminar())
                    {
                        _Transaccion.RollBack();
                        return retorno = _EmpleadoImagen.MsgError;
                    }

                    if (!_EmpleadoImagen.Guardar())
                    {
                        _Transaccion.RollBack();
                        return retorno = _EmpleadoImagen.MsgError;
                    }
                    // The success value is prefixed with "Nombre:", which lets callers tell it
                    // apart from an error message returned on the failure paths.
                    retorno = "Nombre:" + _EmpleadoImagen.Cols.Nombre;
                }
                else
                {
                    _Transaccion.RollBack();
                    return retorno = "Conexión inválida";
                }
                // Commit is reached only when both the delete and the save succeeded.
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return retorno;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                // The log entry reuses the name "EmpleadoImagen_Guardar" for this method.
                Metodos.Save_Msg(this, ex.Message, "EmpleadoImagen_Guardar ");
                return ex.Message;
            }
        }
        /// <summary>
        /// Updates an image record through Modificar inside a transaction. On success the result is
        /// an empty string, because retorno is never set on that path.
        /// </summary>
        public string EmpleadoImagen_Modificar(string pConexion, TRegEmpleadoImagen pEmpleadoImagen)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string retorno = "";
                if (ValidarConexion(pConexion))
                {
                    _EmpleadoImagen = new TEmpleadoImagen(_Transaccion.Conexion);
                    _EmpleadoImagen.Cols = pEmpleadoImagen;
                    // Modificar reads the record just assigned to Cols. A false result rolls back
                    // and returns its MsgError.
                    if (!_EmpleadoImagen.Modificar())
                    {
                        _Transaccion.RollBack();
                        return retorno = _EmpleadoImagen.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return retorno = "Conexión inválida";
                }
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return retorno;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                Metodos.Save_Msg(this, ex.Message, "EmpleadoImagen_Modificar ");
                return ex.Message;
            }
        }
        /// <summary>
        /// Only Empresa and Empleado are set before Eliminar, so the delete is keyed on that pair.
        /// </summary>
        public string EmpleadoImagen_Eliminar(string pConexion, int pEmpresa, int pEmpleado)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string retorno = "";
                if (ValidarConexion(pConexion))
                {
                    _EmpleadoImagen = new TEmpleadoImagen(_Transaccion.Conexion);
                    _EmpleadoImagen.Cols.Empresa = pEmpresa;
                    _EmpleadoImagen.Cols.Empleado = pEmpleado;
                    // A false Eliminar rolls back and returns MsgError. When the delete succeeds
                    // the method commits and returns an empty string.
                    if (!_EmpleadoImagen.Eliminar())
                    {
                        _Transaccion.RollBack();
                        return retorno = _EmpleadoImagen.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return retorno = "Conexión inválida";
                }
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return retorno;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                Metodos.Save_Msg(this, ex.Message, "EmpleadoImagen_Eliminar ");
                return ex.Message;
            }
        }

       /// <summary>
       /// Same pattern as EmpleadoImagen_Consulta: all six key fields must be set before ListKey,
       /// and a miss returns an empty record without MsgError.
       /// </summary>
       public TRegEmpleadosDistribucion EmpleadosDistribucion_Consulta(string pConexion, int pEmpresa, int pEmpleado, int pArea, int pDepto, int pSeccion, int pOficina)
        {
            TRegEmpleadosDistribucion retorno = new TRegEmpleadosDistribucion();
            try
            {
                _EmpleadosDistribucion = new TEmpleadosDistribucion(_Transaccion.Conexion);
                if (ValidarConexion(pConexion))
                {
                    // The key values are written onto the Cols of this second instance, which is
                    // the one ListKey runs on.
                    _EmpleadosDistribucion = new TEmpleadosDistribucion(_Transaccion.Conexion);
                    _EmpleadosDistribucion.Cols.Empresa = pEmpresa;
                    _EmpleadosDistribucion.Cols.Empleado = pEmpleado;
                    _EmpleadosDistribucion.Cols.Area = pArea;
                    _EmpleadosDistribucion.Cols.Depto = pDepto;
                    _EmpleadosDistribucion.Cols.Seccion = pSeccion;
                    _EmpleadosDistribucion.Cols.Oficina = pOficina;
                    if (_EmpleadosDistribucion.ListKey())
                    {
                        // On a hit the Cols record matching the six keys is returned. Otherwise
                        // retorno stays the empty record created at the top.
                        retorno = _EmpleadosDistribucion.Cols;
                    }
                }
                else
                {
                    retorno = new TRegEmpleadosDistribucion { MsgError = "Conexión inválida" };
                }
                // Close runs for the found, not-found and invalid-connection outcomes.
                _Transaccion.Conexion.Close();
                return retorno;
            }
            catch (Exception ex)
            {
                // The catch replaces retorno with a record holding only MsgError, and does not
                // call RollBack because no transaction was begun.
                retorno = new TRegEmpleadosDistribucion { MsgError = ex.Message };
                Metodos.Save_Msg(this, ex.Message, "EmpleadosDistribucion_Consulta ");
                return retorno;
            }
        }

        /// <summary>
        /// Lists distribution rows that match pParam, using the same error convention as
        /// EmpleadoImagen_Listar: a single MsgError record on failure or on an invalid connection.
        /// </summary>
        public List<TRegEmpleadosDistribucion> EmpleadosDistribucion_Listar(string pConexion, ParamFilter pParam)
        {
            List<TRegEmpleadosDistribucion> retorno = new List<TRegEmpleadosDistribucion>();
            try
            {
                if (ValidarConexion(pConexion))
                {
                    _EmpleadosDistribucion = new TEmpleadosDistribucion(_Transaccion.Conexion);
                    // pParam goes to Listar unchanged. On success the method returns ColsList as
                    // built by TEmpleadosDistribucion.
                    if (_EmpleadosDistribucion.Listar(pParam))
                    {
                        retorno = _EmpleadosDistribucion.ColsList;
                    }
                    else
                    {
                        retorno.Add(new TRegEmpleadosDistribucion { MsgError = _EmpleadosDistribucion.MsgError });
                    }
                }
                else
                {
                    retorno.Add(new TRegEmpleadosDistribucion { MsgError = "Conexión inválida" });
                }
                _Transaccion.Conexion.Close();
                return retorno;
            }
            catch (Exception ex)
            {
                // If the exception comes after ColsList was assigned, the error record is appended
                // to that list rather than to an empty one.
                _Transaccion.RollBack();
                retorno.Add(new TRegEmpleadosDistribucion { MsgError = ex.Message });
                Metodos.Save_Msg(this, ex.Message, "EmpleadosDistribucion_Listar ");
                return retorno;
            }
        }

        /// <summary>
        /// Returns the list built by ListarAsociado; on failure the list carries one record with
        /// MsgError, as in EmpleadosDistribucion_Listar.
        /// </summary>
        public List<TRegEmpleadosDistribucion> EmpleadosDistribucion_ListarAsociado(string pConexion, ParamFilter pParam)
        {
            List<TRegEmpleadosDistribucion> retorno = new List<TRegEmpleadosDistribucion>();
            try
            {
                if (ValidarConexion(pConexion))
                {
                    _EmpleadosDistribucion = new TEmpleadosDistribucion(_Transaccion.Conexion);
                    if (_EmpleadosDistribucion.ListarAsociado(pParam))
                    {
                        retorno = _EmpleadosDistribucion.ColsList;
                    }
                    else
                    {
                        retorno.Add(new TRegEmpleadosDistribucion { MsgError = _EmpleadosDistribucion.MsgError });
                    }
                }
                else
                {
                    retorno.Add(new TRegEmpleadosDistribucion { MsgError = "Conexión inválida" });
                }
                _Transaccion.Conexion.Close();
                return retorno;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                retorno.Add(new TRegEmpleadosDistribucion { MsgError = ex.Message });
                Metodos.Save_Msg(this, ex.Message, "EmpleadosDistribucion_ListarAsociado ");
                return retorno;
            }
        }



      /// <summary>
      /// Inserts one distribution row from the caller's record through Guardar inside a
      /// transaction. A false result or an exception undoes the write.
      /// </summary>
      public string EmpleadosDistribucion_Guardar(string pConexion, TRegEmpleadosDistribucion pEmpleadosDistribucion)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string retorno = "";
                if (ValidarConexion(pConexion))
                {
                    _EmpleadosDistribucion = new TEmpleadosDistribucion(_Transaccion.Conexion);
                    _EmpleadosDistribucion.Cols = pEmpleadosDistribucion;
                    // Guardar takes no arguments and writes the record assigned to Cols just
                    // above.
                    if (!_EmpleadosDistribucion.Guardar())
                    {
                        _Transaccion.RollBack();
                        return retorno = _EmpleadosDistribucion.MsgError;
                    }
                    // On success the saved record's Area is returned as text.
                    retorno = _EmpleadosDistribucion.Cols.Area.ToString();
                }
                else
                {
                    _Transaccion.RollBack();
                    return retorno = "Conexión inválida";
                }
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return retorno;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                Metodos.Save_Msg(this, ex.Message, "EmpleadosDistribucion_Guardar ");
                return ex.Message;
            }
        }


        
        /// <summary>
        /// Modificar updates the row described by the caller's record. An empty string signals
        /// success because retorno stays empty on that path.
        /// </summary>
        public string EmpleadosDistribucion_Modificar(string pConexion, TRegEmpleadosDistribucion pEmpleadosDistribucion)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string retorno = "";
                if (ValidarConexion(pConexion))
                {
                    _EmpleadosDistribucion = new TEmpleadosDistribucion(_Transaccion.Conexion);
                    _EmpleadosDistribucion.Cols = pEmpleadosDistribucion;
                    // A false Modificar rolls back the transaction and returns MsgError, so no
                    // partial update is kept.
                    if (!_EmpleadosDistribucion.Modificar())
                    {
                        _Transaccion.RollBack();
                        return retorno = _EmpleadosDistribucion.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return retorno = "Conexión inválida";
                }
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return retorno;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                Metodos.Save_Msg(this, ex.Message, "EmpleadosDistribucion_Modificar ");
                return ex.Message;
            }
        }

      /// <summary>
      /// Deletes the single distribution row named by the six key values, inside a transaction that
      /// is committed only if Eliminar(false) succeeds.
      /// </summary>
      public string EmpleadosDistribucion_Eliminar(string pConexion, int pEmpresa, int pEmpleado, int pArea, int pDepto, int pSeccion, int pOficina)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string retorno = "";
                if (ValidarConexion(pConexion))
                {
                    _EmpleadosDistribucion = new TEmpleadosDistribucion(_Transaccion.Conexion);
                    _EmpleadosDistribucion.Cols.Empresa = pEmpresa;
                    _EmpleadosDistribucion.Cols.Empleado = pEmpleado;
                    _EmpleadosDistribucion.Cols.Area = pArea;
                    _EmpleadosDistribucion.Cols.Depto = pDepto;
                    _EmpleadosDistribucion.Cols.Seccion = pSeccion;
                    _EmpleadosDistribucion.Cols.Oficina = pOficina;
                    // Eliminar(false) is called with the full six-part key; the grouped variant,
                    // Eliminar(true), is the one used by EmpleadosDistribucion_GuardaElimina with
                    // only Empresa and Empleado set.
                    if (!_EmpleadosDistribucion.Eliminar(false))
                    {
                        _Transaccion.RollBack();
                        return retorno = _EmpleadosDistribucion.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return retorno = "Conexión inválida";
                }
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return retorno;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                Metodos.Save_Msg(this, ex.Message, "EmpleadosDistribucion_Eliminar ");
                return ex.Message;
            }

        }

        /// <summary>
        /// Replaces an employee's whole distribution with the supplied list inside one transaction
        /// and returns an empty string on success. For a list of three records where the second
        /// Guardar fails, the delete and the first insert are rolled back and the second record's
        /// MsgError is returned.
        /// </summary>
        public string EmpleadosDistribucion_GuardaElimina(string pConexion, int pEmpresa, int pEmpleado, string pUsuario, List<TRegEmpleadosDistribucion> pEmpleadosDistribucion)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string retorno = "";
                if (ValidarConexion(pConexion))
                {
                    _EmpleadosDistribucion = new TEmpleadosDistribucion(_Transaccion.Conexion);
                    // Only Empresa and Empleado are set before Eliminar(true), so that pair is the
                    // only key available to the grouped delete.
                    _EmpleadosDistribucion.Cols.Empresa = pEmpresa;
                    _EmpleadosDistribucion.Cols.Empleado = pEmpleado;

                    // Eliminar(true) clears the employee's existing distribution rows before the
                    // loop re-inserts the supplied list; the delete and every insert share one
                    // transaction, so any failed Guardar rolls the whole replacement back and the
                    // old distribution survives.
                    if (_EmpleadosDistribucion.Eliminar(true))
                    {
                        // An empty list leaves the employee with no distribution rows after the
                        // delete commits.
                        foreach (TRegEmpleadosDistribucion reg in pEmpleadosDistribucion)
                        {
                            // Each record is stamped with the method's company, employee and user
                            // before saving, so values sent inside the list for those fields are
                            // overwritten and cannot move rows to another employee.
                            reg.Empleado = pEmpleado;
                            reg.Empresa = pEmpresa;
                            reg.Usuario_Modifica = pUsuario;
                            // The same TEmpleadosDistribucion instance is reused for every insert,
                            // with Cols switched to the current list element before each Guardar.
                            _EmpleadosDistribucion.Cols = reg;
                            // Rows are written one per element, in list order, and the first false
                            // result stops the loop and the whole method.
                            if (!_EmpleadosDistribucion.Guardar())
                            {
                                _Transaccion.RollBack();
                                return retorno = _EmpleadosDistribucion.MsgError;
                            }
                        }
                    }
                    else
                    {
                        // A failed grouped delete rolls back before any insert is attempted and
                        // returns its MsgError.
                        _Transaccion.RollBack();
                        return retorno = _EmpleadosDistribucion.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return retorno = "Conexión inválida";
                }
                // Commit is reached only when the delete and every insert succeeded.
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return retorno;

            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                // The log entry here carries the name "Empleados_Guardar" rather than this
                // method's name.
                Metodos.Save_Msg(this, ex.Message, "Empleados_Guardar ");
                return ex.Message;
            }
        }

        /// <summary>
        /// All six key fields must be set on Cols before ListKey; a miss returns an empty record
        /// with no MsgError.
        /// </summary>
        public TRegEmpleadosUbicacion EmpleadosUbicacion_Consulta(string pConexion, int pEmpresa, int pEmpleado, int pArea, int pDepto, int pSeccion, int pOficina)
        {
            // The fresh record is returned unchanged when ListKey finds no row for the six keys.
            TRegEmpleadosUbicacion retorno = new TRegEmpleadosUbicacion();
            try
            {
                _EmpleadosUbicacion = new TEmpleadosUbicacion(_Transaccion.Conexion);
                if (ValidarConexion(pConexion))
                {
                    _EmpleadosUbicacion = new TEmpleadosUbicacion(_Transaccion.Conexion);
                    _EmpleadosUbicacion.Cols.Empresa = pEmpresa;
                    _EmpleadosUbicacion.Cols.Empleado = pEmpleado;
                    _EmpleadosUbicacion.Cols.Area = pArea;
                    _EmpleadosUbicacion.Cols.Depto = pDepto;
                    _EmpleadosUbicacion.Cols.Seccion = pSeccion;
                    _EmpleadosUbicacion.Cols.Oficina = pOficina;
                    if (_EmpleadosUbicacion.ListKey())
                    {
                        // On a hit the Cols record keyed by the six values set above is returned.
                        retorno = _EmpleadosUbicacion.Cols;
                    }
                }
                else
                {
                    retorno = new TRegEmpleadosUbicacion { MsgError = "Conexión inválida" };
                }
                // Close runs for the found, not-found and invalid-connection outcomes alike.
                _Transaccion.Conexion.Close();
                return retorno;
            }
            catch (Exception ex)
            {
                // The catch replaces retorno with a new record holding only MsgError, and calls no
                // RollBack because this lookup begins no transaction.
                retorno = new TRegEmpleadosUbicacion { MsgError = ex.Message };
                Metodos.Save_Msg(this, ex.Message, "EmpleadosUbicacion_Consulta ");
                return retorno;
            }
        }
    }
}
