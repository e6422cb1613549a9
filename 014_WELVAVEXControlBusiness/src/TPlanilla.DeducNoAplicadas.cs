using System;
using System.Collections.Generic;

using WELVAVEX.Mensajes;
using WELVAVEX.Planillas;
using WELVAVEX.AccesoTablas;
using WELVAVEX.CuentasPorCobrar;

namespace WELVAVEX.ControlBusiness
{
    public partial class TPlanilla : TControlBusiness
    {
        #region DeducNoAplicadas

        /// <summary>
        /// Devuelve la lista de deducciones no aplicadas de una empresa
        /// </summary>
        /// <param name="pEmpresa">Empresa</param>
        /// <param name="pConexion">Es la cadena de conexión</param>
        /// <returns>Lista de objetos TRegDeducNoAplicadas </returns>
        public List<TRegDeducNoAplicadas> DeducNoAplicadas_ConsultaDNA(string pConexion, Int32 pEmpresa)
        {
            // On success the returned list is the data layer's ColsList. On failure it holds a
            // single record whose MsgError carries the reason. Callers tell the two apart by
            // checking MsgError on the first element.
            List<TRegDeducNoAplicadas> Regs = new List<TRegDeducNoAplicadas>();
            try
            {
                if (ValidarConexion(pConexion))
                {
                    _DeducNoAplicadas = new TDeducNoAplicadas(_Transaccion.Conexion);
                    // Only the company is set before ListarDNA, so the listing covers every
                    // employee of that company.
                    _DeducNoAplicadas.Cols.Empresa = pEmpresa;
                    if (_DeducNoAplicadas.ListarDNA())
                        Regs = _DeducNoAplicadas.ColsList;
                    else
                        Regs.Add(new TRegDeducNoAplicadas { MsgError = _DeducNoAplicadas.MsgError });
                }
                else
                    Regs.Add(new TRegDeducNoAplicadas { MsgError = "Conexión inválida" });

                // No transaction was begun for this read, so the connection is only closed, not
                // committed.
                _Transaccion.Conexion.Close();
                return Regs;
            }
            catch (Exception ex)
            {
                // Read methods also call RollBack on an exception, so the transaction object is
                // left without a pending transaction before the error record is returned.
                _Transaccion.RollBack();
                Regs.Add(new TRegDeducNoAplicadas { MsgError = ex.Message });
                // The exception is logged under this method's name, and its message is also
                // returned to the caller in the error record.
                Metodos.Save_Msg(this, ex.Message, "DeducNoAplicadas_ConsultaDNA");
                return Regs;
            }
        }

        /// <summary>
        /// Devuelve las deducciones no aplicadas de un empleado determinado
        /// </summary>
        /// <param name="pConexion">Es la cadena de conexión</param>
        /// <param name="pParam">Parametros para la consulta</param>
        /// <returns></returns>
        public List<TRegDeducNoAplicadas> DeducNoAplicadas_Listar(string pConexion, ParamFilter pParam)
        {
            // Same contract as DeducNoAplicadas_ConsultaDNA: data on success, or one record
            // carrying MsgError.
            List<TRegDeducNoAplicadas> Regs = new List<TRegDeducNoAplicadas>();
            try
            {
                if (ValidarConexion(pConexion))
                {
                    _DeducNoAplicadas = new TDeducNoAplicadas(_Transaccion.Conexion);
                    // The filter is passed through unchanged, so its contents decide which
                    // employee's deductions come back.
                    if (_DeducNoAplicadas.Listar(pParam))
                        Regs = _DeducNoAplicadas.ColsList;
                    else
                        Regs.Add(new TRegDeducNoAplicadas { MsgError = _DeducNoAplicadas.MsgError });
                }
                else
                    Regs.Add(new TRegDeducNoAplicadas { MsgError = "Conexión inválida" });

                _Transaccion.Conexion.Close();
                return Regs;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                Regs.Add(new TRegDeducNoAplicadas { MsgError = ex.Message });
                Metodos.Save_Msg(this, ex.Message, "DeducNoAplicadas_Listar ");
                return Regs;
            }
        }

        /// <summary>
        /// Guarda las deducciones no aplicadas de un empleado determinado
        /// </summary>
        /// <param name="pConexion">Es la cadena de conexión</param>
        /// <param name="pDeducNoAplicadas">Objeto deducciones no aplicadas</param>
        /// <returns></returns>
        public string DeducNoAplicadas_Guardar(string pConexion, TRegDeducNoAplicadas pDeducNoAplicadas)
        {
            try
            {
                // The transaction is begun before the connection string is checked. Every early
                // return below therefore rolls it back first, so none leaves a transaction open.
                _Transaccion.BeginTransaction();
                string Resultado = "";

                if (ValidarConexion(pConexion))
                {
                    _DeducNoAplicadas = new TDeducNoAplicadas(_Transaccion.Conexion);
                    // Cols holds the caller's own object, so anything Guardar writes into the
                    // record is visible to the caller after the call.
                    _DeducNoAplicadas.Cols = pDeducNoAplicadas;
                    if (!_DeducNoAplicadas.Guardar())
                    {
                        _Transaccion.RollBack();
                        // The error message from the data layer is returned as is. An empty string
                        // means success, so callers must test for emptiness rather than for a
                        // specific text.
                        return Resultado = _DeducNoAplicadas.MsgError;
                    }
                    else
                        Resultado = "";
                }
                else
                {
                    _Transaccion.RollBack();
                    return Resultado = "Conexión inválida";
                }
                // The commit runs only when the save succeeded. If Commit or Close throws, the
                // catch rolls back and returns the exception message instead of an empty string.
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return Resultado;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                Metodos.Save_Msg(this, ex.Message, "DeducNoAplicadas_Guardar ");
                return ex.Message;
            }
        }

        /// <summary>
        /// Modifica las deducciones no aplicadas de un empleado determinado
        /// </summary>
        /// <param name="pConexion">Es la cadena de conexión</param>
        /// <param name="pDeducNoAplicadas">Objeto deducciones no aplicadas</param>
        /// <returns></returns>
        public string DeducNoAplicadas_Modificar(string pConexion, TRegDeducNoAplicadas pDeducNoAplicadas)
        {
            try
            {
                // Same rule as DeducNoAplicadas_Guardar: the transaction is opened first and
                // rolled back on every failure path.
                _Transaccion.BeginTransaction();
                string Resultado = "";

                if (ValidarConexion(pConexion))
                {
                    _DeducNoAplicadas = new TDeducNoAplicadas(_Transaccion.Conexion);
                    _DeducNoAplicadas.Cols = pDeducNoAplicadas;
                    if (!_DeducNoAplicadas.Modificar())
                    {
                        _Transaccion.RollBack();
                        // A failed update returns the data layer's message. An empty string means
                        // the change was committed.
                        return Resultado = _DeducNoAplicadas.MsgError;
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
                Metodos.Save_Msg(this, ex.Message, "DeducNoAplicadas_Modificar ");
                return ex.Message;
            }
        }

        /// <summary>
        /// Elimina las deducciones no aplicadas de un empleado determinado
        /// </summary>
        /// <param name="pConexion">Es la cadena de conexión</param>
        /// <param name="pEmpresa">Es el cédigo de la empresa</param>
        /// <param name="pEmpleado">Es el código del empleado</param>
        /// <param name="pIngresoDeduccion">Es el ingreso de la deducción</param>
        /// <param name="pTipo">Es el Tipo</param>
        /// <param name="pTipoPlanilla">Es el tipo de planilla</param>
        /// <param name="pNumNomina">Es el número de nómina de la deducción</param>
        /// <returns></returns>
        public string DeducNoAplicadas_Eliminar(string pConexion, Int32 pEmpresa, Int32 pEmpleado, Int32 pIngresoDeduccion, string pTipo, Int32 pTipoPlanilla, int pNumNomina)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string Resultado = "";

                if (ValidarConexion(pConexion))
                {
                    _DeducNoAplicadas = new TDeducNoAplicadas(_Transaccion.Conexion);
                    // These six values together identify the row to delete. Any field left unset
                    // keeps the default of a new Cols record.
                    _DeducNoAplicadas.Cols.Empresa = pEmpresa;
                    _DeducNoAplicadas.Cols.Empleado = pEmpleado;
                    _DeducNoAplicadas.Cols.IngresoDeduccion = pIngresoDeduccion;
                    _DeducNoAplicadas.Cols.Tipo = pTipo;
                    _DeducNoAplicadas.Cols.TipoPlanilla = pTipoPlanilla;
                    _DeducNoAplicadas.Cols.NumNomina = pNumNomina;
                    if (!_DeducNoAplicadas.Eliminar())
                    {
                        _Transaccion.RollBack();
                        return Resultado = _DeducNoAplicadas.MsgError;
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
                Metodos.Save_Msg(this, ex.Message, "DeducNoAplicadas_Eliminar ");
                return ex.Message;
            }
        }

        /// <summary>
        /// Metodo que aplica todos los descuentos del empleado
        /// </summary>
        /// <param name="pConexion">Cadena de conexion</param>
        /// <param name="pListaParametros">Lista de Registros</param>
        /// <returns></returns>
        public string DeducNoAplicadas_Aplicar(string pConexion, List<TRegDeducNoAplicadas> pListaParametros, string pUsuario, string pModulo)
        {
            try
            {
                // The transaction covers the whole batch, including every audit row.
                _Transaccion.BeginTransaction();
                string Resultado = "";

                if (ValidarConexion(pConexion))
                {
                    _DeducNoAplicadas = new TDeducNoAplicadas(_Transaccion.Conexion);

                    // Every record in the list is applied inside the one transaction begun above.
                    // The first failing record, or its failing audit row, rolls back every record
                    // already applied in this call. An empty list commits nothing and returns an
                    // empty string.
                    foreach (TRegDeducNoAplicadas Reg in pListaParametros)
                    {
                        // The same TDeducNoAplicadas instance is reused for every record. Its Cols
                        // is replaced by the caller's object on each pass, so Aplicar always acts
                        // on the current record only.
                        _DeducNoAplicadas.Cols = Reg;
                        if (!_DeducNoAplicadas.Aplicar())
                        {
                            _Transaccion.RollBack();
                            return Resultado = _DeducNoAplicadas.MsgError;
                        }
                        else
                        {
                            #region GUARDAR ACCION AUDIT
                            // The audit row is built on the transaction's connection, so it is
                            // committed or rolled back together with the deduction it describes.
                            _Audit = new TAudit(_Transaccion.Conexion);
                            _Audit.Cols.Type = "I";
                            _Audit.Cols.TableName = "DEDUCC_NO_APLICA";
                            _Audit.Cols.PrimaryKeyField = "Empresa|Empleado|Deduccion|Tipo|TipoPlanilla|NumNomina";
                            // The key values are joined with "|" in the order written here. For
                            // example, Empresa 1, Empleado 25, IngresoDeduccion 3, Tipo "A",
                            // TipoPlanilla 2 and NumNomina 7 give "1|25|3|A|2|7".
                            _Audit.Cols.PrimaryKeyValue = Reg.Empresa.ToString() + "|" + Reg.Empleado.ToString() + "|" + Reg.IngresoDeduccion.ToString() + "|" + Reg.Tipo + "|" + Reg.TipoPlanilla.ToString() + "|" + Reg.NumNomina.ToString();
                            _Audit.Cols.FieldName = "Abono";
                            // The old value is the balance before this payment, read from the
                            // record the caller passed in, not from the database.
                            _Audit.Cols.OldValue = Reg.Saldo.ToString();
                            // The new value is the balance minus the payment. For example, Saldo
                            // 50000 and Abono 12000 store "38000". Both come from the caller's
                            // record, so they reflect what the caller sent, not what Aplicar left
                            // in the table.
                            _Audit.Cols.NewValue = (Reg.Saldo - Reg.Abono).ToString();
                            _Audit.Cols.Usuario_ID = pUsuario;
                            _Audit.Cols.Module = pModulo;
                            _Audit.Cols.EsProceso = false;
                            // A failed audit write undoes the applied deduction as well. A
                            // deduction is never kept without its audit row.
                            if (!_Audit.Guardar())
                            {
                                _Transaccion.RollBack();
                                return Resultado = _Audit.MsgError;
                            }
                            #endregion
                        }
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return Resultado = "Conexión inválida";
                }
                // The commit is reached only after every record and its audit row succeeded. A
                // non-empty return always means nothing from this call was kept.
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return Resultado;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                // Any exception in the batch rolls back all applied records and audit rows of this
                // call and returns the exception message.
                Metodos.Save_Msg(this, ex.Message, "GenerarPlanilla ");
                return ex.Message;
            }
        }


        #endregion


        #region DetalleFormatoReporte

        /// <summary>
        /// Consulta los datos de la tabla de la línea del formato de reporte solicitado.
        /// </summary>
        /// <param name="pConexion">Conexión activa con base de datos.</param>
        /// <param name="pEmpresa">Código de la empresa.</param>
        /// <param name="pId">Consecutivo de la línea del formato del reporte.</param>
        /// <returns>Registro con los datos de la línea del formato del reporte.</returns>
        public TRegDetalleFormatoReporte DetalleFormatoReporte_Consulta(string pConexion, Int32 pEmpresa, Int32 pId)
        {
            // The record starts empty. If ListKey finds nothing, this empty record is returned
            // with no MsgError, so an empty result and a missing row look the same to the caller.
            TRegDetalleFormatoReporte Reg = new TRegDetalleFormatoReporte();

            try
            {
                _DetalleFormatoReporte = new TDetalleFormatoReporte(_Transaccion.Conexion);

                if (ValidarConexion(pConexion))
                {
                    _DetalleFormatoReporte = new TDetalleFormatoReporte(_Transaccion.Conexion);
                    _DetalleFormatoReporte.Cols.Empresa = pEmpresa;
                    _DetalleFormatoReporte.Cols.Id = pId;

                    // Only a successful ListKey replaces the empty record. A failed lookup does
                    // not copy MsgError here.
                    if (_DetalleFormatoReporte.ListKey())
                        Reg = _DetalleFormatoReporte.Cols;
                }
                else
                    Reg = new TRegDetalleFormatoReporte { MsgError = "Conexión inválida" };

                _Transaccion.Conexion.Close();
                return Reg;
            }
            catch (Exception ex)
            {
                // The catch returns a new record carrying only the exception message and logs it.
                // It neither rolls back nor closes the connection.
                Reg = new TRegDetalleFormatoReporte { MsgError = ex.Message };
                Metodos.Save_Msg(this, ex.Message, "DetalleFormatoReporte_Consulta ");
                return Reg;
            }
        }

        /// <summary>
        /// Lista todos los datos de la tabla de la línea del formato de reporte.
        /// </summary>
        /// <param name="pConexion">Conexión activa con base de datos.</param>
        /// <param name="pParam">Filtro de consulta de la tabla de línea del formato del reporte.</param>
        /// <returns>Lista de objetos con datos de la línea del formato del reporte.</returns>
        public List<TRegDetalleFormatoReporte> DetalleFormatoReporte_Listar(string pConexion, ParamFilter pParam)
        {
            List<TRegDetalleFormatoReporte> Regs = new List<TRegDetalleFormatoReporte>();

            try
            {
                if (ValidarConexion(pConexion))
                {
                    _DetalleFormatoReporte = new TDetalleFormatoReporte(_Transaccion.Conexion);

                    if (_DetalleFormatoReporte.Listar(pParam))
                        Regs = _DetalleFormatoReporte.ColsList;
                    else
                        Regs.Add(new TRegDetalleFormatoReporte { MsgError = _DetalleFormatoReporte.MsgError });
                }
                else
                    Regs.Add(new TRegDetalleFormatoReporte { MsgError = "Conexión inválida" });

                _Transaccion.Conexion.Close();
                return Regs;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                Regs.Add(new TRegDetalleFormatoReporte { MsgError = ex.Message });
                Metodos.Save_Msg(this, ex.Message, "DetalleFormatoReporte_Listar ");
                return Regs;
            }
        }

        /// <summary>
        /// Guarda in registro en la tabla de la línea del formato de reporte
        /// </summary>
        /// <param name="pConexion">Conexión activa con base de datos.</param>
        /// <param name="pDetalleFormatoReporte">Parametro que determina todos los datos que contiene la línea del formato del reporte.</param>
        /// <returns>Mensaje indicando el consecutivo asignado o el error que generó la transacción.</returns>
        public string DetalleFormatoReporte_Guardar(string pConexion, TRegDetalleFormatoReporte pDetalleFormatoReporte)
        {
            try
            {
                // The transaction is opened before validation, as in every write method here, and
                // is rolled back on each early return.
                _Transaccion.BeginTransaction();
                string Resultado = "";

                if (ValidarConexion(pConexion))
                {
                    _DetalleFormatoReporte = new TDetalleFormatoReporte(_Transaccion.Conexion);
                    _DetalleFormatoReporte.Cols = pDetalleFormatoReporte;

                    // When the save fails, the message is returned instead of an Id. Callers must
                    // tell an error text from a numeric Id.
                    if (!_DetalleFormatoReporte.Guardar())
                    {
                        _Transaccion.RollBack();
                        return Resultado = _DetalleFormatoReporte.MsgError;
                    }

                    // Id is read after Guardar, so it holds the consecutive assigned by the save.
                    // That number is the success result, and the return value is never empty on
                    // success.
                    Resultado = _DetalleFormatoReporte.Cols.Id.ToString();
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
                Metodos.Save_Msg(this, ex.Message, "DetalleFormatoReporte_Guardar ");
                return ex.Message;
            }
        }

        /// <summary>
        /// Modifica in registro en la tabla de la línea del formato de reporte
        /// </summary>
        /// <param name="pConexion">Conexión activa con base de datos.</param>
        /// <param name="pDetalleFormatoReporte">Parametro que determina todos los datos que contiene la línea del formato del reporte.</param>
        /// <returns>Mensaje indicando vacío si funcionó o el error que generó la transacción.</returns>
        public string DetalleFormatoReporte_Modificar(string pConexion, TRegDetalleFormatoReporte pDetalleFormatoReporte)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string Resultado = "";

                if (ValidarConexion(pConexion))
                {
                    _DetalleFormatoReporte = new TDetalleFormatoReporte(_Transaccion.Conexion);
                    _DetalleFormatoReporte.Cols = pDetalleFormatoReporte;

                    // Modificar works from the caller's record as a whole, so fields left empty in
                    // that record are passed on as they are.
                    if (!_DetalleFormatoReporte.Modificar())
                    {
                        _Transaccion.RollBack();
                        return Resultado = _DetalleFormatoReporte.MsgError;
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
                Metodos.Save_Msg(this, ex.Message, "DetalleFormatoReporte_Modificar ");
                return ex.Message;
            }
        }

        /// <summary>
        /// Elimina registros en la tabla de la línea del formato de reporte
        /// </summary>
        /// <param name="pConexion">Conexión activa con base de datos.</param>
        /// <param name="pEmpresa">Código de la empresa.</param>
        /// <param name="pId">Consecutivo de la línea del formato de reporte.</param>
        /// <returns>Mensaje indicando vacío si funcionó o el error que generó la transacción.</returns>
        public string DetalleFormatoReporte_Eliminar(string pConexion, Int32 pEmpresa, Int32 pId)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string Resultado = "";

                if (ValidarConexion(pConexion))
                {
                    _DetalleFormatoReporte = new TDetalleFormatoReporte(_Transaccion.Conexion);
                    _DetalleFormatoReporte.Cols.Empresa = pEmpresa;
                    _DetalleFormatoReporte.Cols.Id = pId;

                    // The row is found by company and Id only.
                    if (!_DetalleFormatoReporte.Eliminar())
                    {
                        _Transaccion.RollBack();
                        return Resultado = _DetalleFormatoReporte.MsgError;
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
                Metodos.Save_Msg(this, ex.Message, "DetalleFormatoReporte_Eliminar ");
                return ex.Message;
            }
        }


        #endregion


        #region Departamentos

        /// <summary>
        /// Consulta los datos de la tabla de departamentos de una empresa.
        /// </summary>
        /// <param name="pConexion">Conexión activa con base de datos.</param>
        /// <param name="pEmpresa">Código de la empresa.</param>
        /// <param name="pArea">Código del área de la empresa.</param>
        /// <param name="pId">Consecutivo de departamentos en la tabla de áreas.</param>
        /// <returns>Registro con los datos del departamento solicitado.</returns>
        public TRegDepartamentos Departamentos_Consulta(string pConexion, Int32 pEmpresa, Int32 pArea, Int32 pId)
        {
            TRegDepartamentos Reg = new TRegDepartamentos();

            try
            {
                _Departamentos = new TDepartamentos(_Transaccion.Conexion);

                if (ValidarConexion(pConexion))
                {
                    _Departamentos = new TDepartamentos(_Transaccion.Conexion);
                    // Empresa, Area and Id together form the key of a department.
                    _Departamentos.Cols.Empresa = pEmpresa;
                    _Departamentos.Cols.Area = pArea;
                    _Departamentos.Cols.Id = pId;

                    // Unlike the other single-record lookups in this class, a failed ListKey
                    // copies the data layer's MsgError into the result, so a missing department is
                    // reported with a message.
                    if (_Departamentos.ListKey())
                        Reg = _Departamentos.Cols;
                    else
                        Reg.MsgError = _Departamentos.MsgError;
                }
                else
                    Reg = new TRegDepartamentos { MsgError = "Conexión inválida" };

                _Transaccion.Conexion.Close();
                return Reg;
            }
            catch (Exception ex)
            {
                Reg = new TRegDepartamentos { MsgError = ex.Message };
                Metodos.Save_Msg(this, ex.Message, "Departamentos_Consulta ");
                return Reg;
            }
        }

        /// <summary>
        /// Lista los departamentos de una empresa determinada.
        /// </summary>
        /// <param name="pConexion">Conexión activa con base de datos.</param>
        /// <param name="pParam">Filtro de consulta de la tabla de departamentos.</param>
        /// <returns>Lista de objetos con datos de departamentos de una empresa.</returns>
        public List<TRegDepartamentos> Departamentos_Listar(string pConexion, ParamFilter pParam)
        {
            List<TRegDepartamentos> Regs = new List<TRegDepartamentos>();

            try
            {
                if (ValidarConexion(pConexion))
                {
                    _Departamentos = new TDepartamentos(_Transaccion.Conexion);

                    if (_Departamentos.Listar(pParam))
                        Regs = _Departamentos.ColsList;
                    else
                        Regs.Add(new TRegDepartamentos { MsgError = _Departamentos.MsgError });
                }
                else
                    Regs.Add(new TRegDepartamentos { MsgError = "Conexión inválida" });

                _Transaccion.Conexion.Close();
                return Regs;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                Regs.Add(new TRegDepartamentos { MsgError = ex.Message });
                Metodos.Save_Msg(this, ex.Message, "Departamentos_Listar ");
                return Regs;
            }
        }

        /// <summary>
        /// Guarda in registro en la tabla de departamentos de las áreas de la empresa
        /// </summary>
        /// <param name="pConexion">Conexión activa con base de datos.</param>
        /// <param name="pDepartamentos">Parametro que determina todos los datos que contiene el departamento.</param>
        /// <returns>Mensaje indicando el consecutivo asignado o el error que generó la transacción.</returns>
        public string Departamentos_Guardar(string pConexion, TRegDepartamentos pDepartamentos)
        {
            try
            {
                // The transaction is opened before validation and rolled back on each early
                // return.
                _Transaccion.BeginTransaction();
                string Resultado = "";

                if (ValidarConexion(pConexion))
                {
                    _Departamentos = new TDepartamentos(_Transaccion.Conexion);
                    _Departamentos.Cols = pDepartamentos;

                    if (!_Departamentos.Guardar())
                    {
                        _Transaccion.RollBack();
                        return Resultado = _Departamentos.MsgError;
                    }

                    // The success result is the department's Id as assigned by Guardar, read
                    // before the commit.
                    Resultado = _Departamentos.Cols.Id.ToString();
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
                Metodos.Save_Msg(this, ex.Message, "Departamentos_Guardar ");
                return ex.Message;
            }
        }

        /// <summary>
        /// Modifica el registro en la tabla de departamentos de las áreas de la empresa
        /// </summary>
        /// <param name="pConexion">Conexión activa con base de datos.</param>
        /// <param name="pDepartamentos">Parámetro que determina los datos a modificar del departamento.</param>
        /// <returns>Mensaje indicando vacío si funcionó o el error que generó la transacción.</returns>
        public string Departamentos_Modificar(string pConexion, TRegDepartamentos pDepartamentos)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string Resultado = "";

                if (ValidarConexion(pConexion))
                {
                    _Departamentos = new TDepartamentos(_Transaccion.Conexion);
                    _Departamentos.Cols = pDepartamentos;

                    // An empty string return means the update was committed.
                    if (!_Departamentos.Modificar())
                    {
                        _Transaccion.RollBack();
                        return Resultado = _Departamentos.MsgError;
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
                Metodos.Save_Msg(this, ex.Message, "Departamentos_Modificar ");
                return ex.Message;
            }
        }

        /// <summary>
        /// Elimina los datos del registro en la tabla de departamentos de las áreas de la empresa
        /// </summary>
        /// <param name="pConexion">Conexión activa con base de datos.</param>
        /// <param name="pEmpresa">Código de la empresa.</param>
        /// <param name="pArea">Código de departamento de la tabla de áreas.</param>
        /// <param name="pId">Consecutivo de departamentos en la tabla de áreas.</param>
        /// <returns>Mensaje indicando vacío si funcionó o el error que generó la transacción.</returns>
        public string Departamentos_Eliminar(string pConexion, Int32 pEmpresa, Int32 pArea, Int32 pId)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string Resultado = "";

                if (ValidarConexion(pConexion))
                {
                    _Departamentos = new TDepartamentos(_Transaccion.Conexion);
                    // All three key parts must be given. A department is only identified within
                    // its company and area.
                    _Departamentos.Cols.Empresa = pEmpresa;
                    _Departamentos.Cols.Area = pArea;
                    _Departamentos.Cols.Id = pId;

                    if (!_Departamentos.Eliminar())
                    {
                        _Transaccion.RollBack();
                        return Resultado = _Departamentos.MsgError;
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
                Metodos.Save_Msg(this, ex.Message, "Departamentos_Eliminar ");
                return ex.Message;
            }
        }


        #endregion


        #region DocumentosEmbPension

        /// <summary>
        /// Consulta los datos de la tabla de documentos asociados con los embargos y pensiones alimenticias.
        /// </summary>
        /// <param name="pConexion">Conexión activa con base de datos.</param>
        /// <param name="pEmpresa">Código de la empresa.</param>
        /// <param name="pEmpleado">Código del empleado.</param>
        /// <param name="pDocumento_Nombre">Nombre del documento asociado con el embargo o pensión.</param>
        /// <param name="pNumero_Pension">Número de la pensión alimenticia.</param>
        /// <returns>Registro con los datos del documento solicitado.</returns>
        public TRegDocumentosEmbPension DocumentosEmbPension_Consulta(string pConexion, Int32 pEmpresa, Int32 pEmpleado, string pDocumento_Nombre, Int32 pNumero_Pension)
        {
            TRegDocumentosEmbPension Reg = new TRegDocumentosEmbPension();

            try
            {
                _DocumentosEmbPension = new TDocumentosEmbPension(_Transaccion.Conexion);

                if (ValidarConexion(pConexion))
                {
                    // Empresa, Empleado, Documento_Nombre and Numero_Pension together form the key
                    // of a document. The name is part of the key, so its exact spelling matters.
                    _DocumentosEmbPension = new TDocumentosEmbPension(_Transaccion.Conexion);
                    _DocumentosEmbPension.Cols.Empresa = pEmpresa;
                    _DocumentosEmbPension.Cols.Empleado = pEmpleado;
                    _DocumentosEmbPension.Cols.Documento_Nombre = pDocumento_Nombre;
                    _DocumentosEmbPension.Cols.Numero_Pension = pNumero_Pension;

                    // If no document matches, the empty record from the start of the method is
                    // returned with no MsgError.
                    if (_DocumentosEmbPension.ListKey())
                        Reg = _DocumentosEmbPension.Cols;
                }
                else
                    Reg = new TRegDocumentosEmbPension { MsgError = "Conexión inválida" };

                _Transaccion.Conexion.Close();
                return Reg;
            }
            catch (Exception ex)
            {
                Reg = new TRegDocumentosEmbPension { MsgError = ex.Message };
                Metodos.Save_Msg(this, ex.Message, "DocumentosEmbPension_Consulta ");
                return Reg;
            }
        }

        /// <summary>
        /// Lista todos los datos de la tabla de documentos asociados con los embargos y pensiones alimenticias.
        /// </summary>
        /// <param name="pConexion">Conexión activa con base de datos.</param>
        /// <param name="pParam">Filtro de consulta de la tabla de documentos de los embargos y pensiones alimenticias.</param>
        /// <returns>Lista de objetos con datos de los documentos de embargos y pensiones.</returns>
        public List<TRegDocumentosEmbPension> DocumentosEmbPension_Listar(string pConexion, ParamFilter pParam)
        {
            List<TRegDocumentosEmbPension> Regs = new List<TRegDocumentosEmbPension>();

            try
            {
                if (ValidarConexion(pConexion))
                {
                    _DocumentosEmbPension = new TDocumentosEmbPension(_Transaccion.Conexion);

                    if (_DocumentosEmbPension.Listar(pParam))
                        Regs = _DocumentosEmbPension.ColsList;
                    else
                        Regs.Add(new TRegDocumentosEmbPension { MsgError = _DocumentosEmbPension.MsgError });
                }
                else
                    Regs.Add(new TRegDocumentosEmbPension { MsgError = "Conexión inválida" });

                _Transaccion.Conexion.Close();
                return Regs;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                Regs.Add(new TRegDocumentosEmbPension { MsgError = ex.Message });
                Metodos.Save_Msg(this, ex.Message, "DocumentosEmbPension_Listar ");
                return Regs;
            }
        }

        /// <summary>
        /// Guarda in registro en la tabla de documentos de los embargos y pensiones alimenticias
        /// </summary>
        /// <param name="pConexion">Conexión activa con base de datos.</param>
        /// <param name="pDocumentosEmbPension">Parametro que determina los datos de un documento del embargo o pensión.</param>
        /// <returns>Mensaje vacío si funcionó o el error que generó la transacción.</returns>
        public string DocumentosEmbPension_Guardar(string pConexion, TRegDocumentosEmbPension pDocumentosEmbPension)
        {
            try
            {
                // The transaction is opened before validation and rolled back on each early
                // return.
                _Transaccion.BeginTransaction();
                string Resultado = "";

                if (ValidarConexion(pConexion))
                {
                    _DocumentosEmbPension = new TDocumentosEmbPension(_Transaccion.Conexion);
                    _DocumentosEmbPension.Cols = pDocumentosEmbPension;

                    // On success the result stays an empty string, not an identifier, unlike the
                    // Guardar methods for report lines and departments.
                    if (!_DocumentosEmbPension.Guardar())
                    {
                        _Transaccion.RollBack();
                        return Resultado = _DocumentosEmbPension.MsgError;
                    }
                    else
                        Resultado = "";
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
                Metodos.Save_Msg(this, ex.Message, "DocumentosEmbPension_Guardar ");
                return ex.Message;
            }
        }

        /// <summary>
        /// Modifica los datos del registro en la tabla de documentos de los embargos y pensiones alimenticias
        /// </summary>
        /// <param name="pConexion">Conexión activa con base de datos.</param>
        /// <param name="pDocumentosEmbPension">Parámetro que determina los datos a modificar de un documento del embargo o pensión.</param>
        /// <returns>Mensaje indicando vacío si funcionó o el error que generó la transacción.</returns>
        public string DocumentosEmbPension_Modificar(string pConexion, TRegDocumentosEmbPension pDocumentosEmbPension)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string Resultado = "";

                if (ValidarConexion(pConexion))
                {
                    _DocumentosEmbPension = new TDocumentosEmbPension(_Transaccion.Conexion);
                    _DocumentosEmbPension.Cols = pDocumentosEmbPension;

                    // An empty string return means the document change was committed.
                    if (!_DocumentosEmbPension.Modificar())
                    {
                        _Transaccion.RollBack();
                        return Resultado = _DocumentosEmbPension.MsgError;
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
                Metodos.Save_Msg(this, ex.Message, "DocumentosEmbPension_Modificar ");
                return ex.Message;
            }
        }

        /// <summary>
        /// Elimina los datos del registro en la tabla de documentos de los embargos y pensiones alimenticias
        /// </summary>
        /// <param name="pConexion">Conexión activa con base de datos.</param>
        /// <param name="pEmpresa">Código de la empresa.</param>
        /// <param name="pEmpleado">Código del empleado.</param>
        /// <param name="pDocumento_Nombre">Nombre del documento asociado con el embargo o pensión.</param>
        /// <param name="pNumero_Pension">Número de la pensión alimenticia.</param>
        /// <returns>Mensaje indicando vacío si funcionó o el error que generó la transacción.</returns>
        public string DocumentosEmbPension_Eliminar(string pConexion, Int32 pEmpresa, Int32 pEmpleado, string pDocumento_Nombre, Int32 pNumero_Pension)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string Resultado = "";

                if (ValidarConexion(pConexion))
                {
                    // The document to delete is found by the same four-part key used by
                    // DocumentosEmbPension_Consulta.
                    _DocumentosEmbPension = new TDocumentosEmbPension(_Transaccion.Conexion);
                    _DocumentosEmbPension.Cols.Empresa = pEmpresa;
                    _DocumentosEmbPension.Cols.Empleado = pEmpleado;
                    _DocumentosEmbPension.Cols.Documento_Nombre = pDocumento_Nombre;
                    _DocumentosEmbPension.Cols.Numero_Pension = pNumero_Pension;

                    if (!_DocumentosEmbPension.Eliminar())
                    {
                        _Transaccion.RollBack();
                        return Resultado = _DocumentosEmbPension.MsgError;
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
                Metodos.Save_Msg(this, ex.Message, "DocumentosEmbPension_Eliminar ");
                return ex.Message;
            }
        }


        #endregion


        #region EmbargosPensiones

	    /// <summary>
        /// Consulta los datos de la tabla de embargos y pensiones alimenticias.
        /// </summary>
        /// <param name="pConexion">Conexión activa con base de datos.</param>
        /// <param name="pEmpresa">Código de la empresa.</param>
        /// <param name="pEmpleado">Código del empleado.</param>
        /// <param name="pEmbargo">Código del embargo y pensión.</param>
        /// <returns>Registro con los datos del embargo o pensión solicitado.</returns>
        public TRegEmbargosPensiones EmbargosPensiones_Consulta(string pConexion, Int32 pEmpresa, Int32 pEmpleado, Int32 pEmbargo)
        {
            TRegEmbargosPensiones Reg = new TRegEmbargosPensiones();

            try
            {
                _EmbargosPensiones = new TEmbargosPensiones(_Transaccion.Conexion);

                if (ValidarConexion(pConexion))
                {
                    // Empresa, Empleado and Embargo together form the key of a garnishment or
                    // alimony record.
                    _EmbargosPensiones = new TEmbargosPensiones(_Transaccion.Conexion);
                    _EmbargosPensiones.Cols.Empresa = pEmpresa;
                    _EmbargosPensiones.Cols.Empleado = pEmpleado;
                    _EmbargosPensiones.Cols.Embargo = pEmbargo;

                    // A missing record yields the empty record without MsgError.
                    if (_EmbargosPensiones.ListKey())
                        Reg = _EmbargosPensiones.Cols;
                }
                else
                    Reg = new TRegEmbargosPensiones { MsgError = "Conexión inválida" };

                _Transaccion.Conexion.Close();
                return Reg;
            }
            catch (Exception ex)
            {
                Reg = new TRegEmbargosPensiones { MsgError = ex.Message };
                Metodos.Save_Msg(this, ex.Message, "EmbargosPensiones_Consulta ");
                return Reg;
            }
        }

        /// <summary>
        /// Lista los embargos y pensiones de una empresa según su estado
        /// </summary>
        /// <param name="pConexion">Conexión activa con base de datos.</param>
        /// <param name="pEmpresa">Código de la empresa.</param>
        /// <param name="pEstado">Estado del embargo.</param>
        /// <returns>Lista de objetos con datos de los embargos.</returns>
        public List<TRegEmbargosPensiones> EmbargosPensiones_ListarEP(string pConexion, int pEmpresa, string pEstado)
        {
            List<TRegEmbargosPensiones> Regs = new List<TRegEmbargosPensiones>();

            try
            {
                if (ValidarConexion(pConexion))
                {
                    _EmbargosPensiones  = new TEmbargosPensiones(_Transaccion.Conexion);

                    // The list is filtered by company and by the given state only. The state text
                    // is passed unchanged to ListarEP.
                    _EmbargosPensiones.Cols.Empresa = pEmpresa;
                    _EmbargosPensiones.Cols.Estado = pEstado;

                    // On failure the list holds one record with MsgError, following the same
                    // contract as the other list methods.
                    if (_EmbargosPensiones.ListarEP())
                        Regs = _EmbargosPensiones.ColsList;
                    else
                        Regs.Add(new TRegEmbargosPensiones { MsgError = _EmbargosPensiones.MsgError });
                }
                else
                    Regs.Add(new TRegEmbargosPensiones { MsgError = "Conexión inválida" });

                // Read path: the connection is closed without a commit because no transaction was
                // begun.
                _Transaccion.Conexion.Close();
                return Regs;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                Regs.Add(new TRegEmbargosPensiones { MsgError = ex.Message });
                Metodos.Save_Msg(this, ex.Message, "EmbargosPensiones_ListarEP ");
                return Regs;
            }
        }


        #endregion
    }
}
