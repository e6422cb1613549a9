/*
 * Exposes HR operations as methods on the partial TRH class: PreLiquidacionSalDevengados records,
 * liquidation calculation and execution, AnularVacaciones, category revaluation,
 * AumentoRetroActivo, and Recargos and Suspension records. Each method checks pConexion with
 * ValidarConexion and then hands the work to a table or process object built on the shared
 * _Transaccion.Conexion. Read methods open no transaction and report failures inside the returned
 * record's MsgError. Most string-returning write methods begin a transaction first; they roll back
 * and return the error text on failure, or commit, close and return an empty string. The
 * per-entity fields such as _Recargos and _TRH are instance state reassigned on every call, so an
 * instance only remembers the last object it used.
 */
using System;
using System.Collections.Generic;
using WELVAVEX.AccesoDatos;
using WELVAVEX.AccesoTablas;
using WELVAVEX.Mensajes;
using WELVAVEX.RH;
using WELVAVEX.Planillas;

namespace WELVAVEX.ControlBusiness
{
    public partial class TRH : TControlBusiness
    {
        #region PreLiquidacionSalDevengados

        /// <summary>
        /// Looks up one PreLiquidacionSalDevengados row by its four key values through ListKey. On
        /// success the caller receives the table object's own Cols record. On a lookup failure, an
        /// invalid connection or an exception, the caller instead gets an otherwise blank record
        /// whose MsgError holds the reason. Callers therefore test MsgError, not null, to detect
        /// failure.
        /// </summary>
        public TRegPreLiquidacionSalDevengados PreLiquidacionSalDevengados_Consulta(string pConexion, int Empresa, int Empleado,
            int Mes, int Ano)
        {
            var reg = new TRegPreLiquidacionSalDevengados();
            try
            {
                // The table object is built before the connection check so its Cols can take the
                // key values; as a pure read, no transaction is begun.
                _PreLiquidacionSalDevengados = new TPreLiquidacionSalDevengados(_Transaccion.Conexion);
                if (ValidarConexion(pConexion))
                {
                    //Carga los parámetros
                    _PreLiquidacionSalDevengados.Cols.Empresa = Empresa;
                    _PreLiquidacionSalDevengados.Cols.Empleado = Empleado;
                    _PreLiquidacionSalDevengados.Cols.Mes = Mes;
                    _PreLiquidacionSalDevengados.Cols.Ano = Ano;

                    // ListKey signals success as a bool and leaves its error text in MsgError,
                    // which is copied onto the blank record on failure.
                    if (_PreLiquidacionSalDevengados.ListKey())
                        reg = _PreLiquidacionSalDevengados.Cols;
                    else
                        reg.MsgError = _PreLiquidacionSalDevengados.MsgError;
                }
                else
                    reg = new TRegPreLiquidacionSalDevengados
                    {
                        MsgError = "Conexión inválida"
                    };
                // Close is reached on the normal and invalid-connection paths; the catch block
                // returns without reaching it.
                _Transaccion.Conexion.Close();
                return reg;
            }
            catch (Exception ex)
            {
                // A fresh record replaces anything partly filled, so the caller sees only the
                // exception text; Save_Msg logs it tagged with this method's name.
                reg = new TRegPreLiquidacionSalDevengados();
                reg.MsgError = ex.Message;
                Metodos.Save_Msg(this, ex.Message, "PreLiquidacionSalDevengados_Consulta");
                return reg;
            }
        }

        /// <summary>
        /// Returns the PreLiquidacionSalDevengados rows matching pParam. Failures never surface as
        /// an exception: they arrive as a one-element list whose only record carries MsgError. A
        /// caller must therefore tell that error record apart from a genuine single-row result by
        /// checking MsgError.
        /// </summary>
        public List<TRegPreLiquidacionSalDevengados> PreLiquidacionSalDevengados_Lista(string pConexion, ParamFilter pParam)
        {
            var pList = new List<TRegPreLiquidacionSalDevengados>();
            try
            {
                _PreLiquidacionSalDevengados = new TPreLiquidacionSalDevengados(_Transaccion.Conexion);
                if (ValidarConexion(pConexion))
                {
                    // On success the list handed back is the table object's own ColsList instance.
                    if (_PreLiquidacionSalDevengados.Listar(pParam))
                        pList = (_PreLiquidacionSalDevengados.ColsList);
                    else
                    {
                        var reg = new TRegPreLiquidacionSalDevengados();
                        reg.MsgError = _PreLiquidacionSalDevengados.MsgError;
                        pList.Add(reg);
                    }
                }
                else
                {
                    // An invalid connection is reported in the same shape as a query failure, a
                    // single record holding the message.
                    pList = new List<TRegPreLiquidacionSalDevengados>
                    {
                        new TRegPreLiquidacionSalDevengados {MsgError = "Conexión inválida"}
                    };
                }
                _Transaccion.Conexion.Close();
                return pList;
            }
            catch (Exception ex)
            {
                pList = new List<TRegPreLiquidacionSalDevengados>
                {
                    new TRegPreLiquidacionSalDevengados {MsgError = ex.Message}
                };
                Metodos.Save_Msg(this, ex.Message, "PreLiquidacionSalDevengados_Lista");
                return pList;
            }
        }

        /// <summary>
        /// Updates a PreLiquidacionSalDevengados row from the caller's record inside a transaction.
        /// An empty string means the change was committed; any other string is the error text after
        /// a rollback.
        /// </summary>
        public string PreLiquidacionSalDevengados_Modificar(string pConexion, TRegPreLiquidacionSalDevengados pPreLiquidacionSalDevengados)
        {
            try
            {
                // Because the transaction starts before the connection is validated, every exit,
                // including the invalid-connection branch, must end in RollBack or Commit.
                _Transaccion.BeginTransaction();
                var pMsg = "";
                if (ValidarConexion(pConexion))
                {
                    // The caller's record is handed over whole as Cols, so whatever values it
                    // carries are what Modificar works from.
                    _PreLiquidacionSalDevengados = new TPreLiquidacionSalDevengados(_Transaccion.Conexion)
                    {
                        Cols = pPreLiquidacionSalDevengados
                    };

                    if (!_PreLiquidacionSalDevengados.Modificar())
                    {
                        _Transaccion.RollBack();
                        // The assignment to pMsg inside the return has no further effect; the
                        // value returned is the table object's MsgError.
                        return pMsg = _PreLiquidacionSalDevengados.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return  pMsg = "Conexión inválida";
                }

                // Reached only after a successful update, with pMsg still empty, which callers
                // read as success.
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return pMsg;
            }
            catch (Exception ex)
            {
                // Rolling back before logging means the failed work is already undone by the time
                // Save_Msg runs.
                _Transaccion.RollBack();
                Metodos.Save_Msg(this, ex.Message, "PreLiquidacionSalDevengados_Modificar");
                return ex.Message;
            }
        }

        /// <summary>
        /// Inserts the caller's record as a new PreLiquidacionSalDevengados row, following the same
        /// contract as the update: empty string after commit, error text after rollback.
        /// </summary>
        public string PreLiquidacionSalDevengados_Guardar(string pConexion, TRegPreLiquidacionSalDevengados pPreLiquidacionSalDevengados)
        {
            try
            {
                _Transaccion.BeginTransaction();
                var pMsg = "";
                if (ValidarConexion(pConexion))
                {
                    _PreLiquidacionSalDevengados = new TPreLiquidacionSalDevengados(_Transaccion.Conexion)
                    {
                        Cols = pPreLiquidacionSalDevengados
                    };

                    // A false return from Guardar undoes the transaction and passes the table
                    // object's MsgError straight back.
                    if (!_PreLiquidacionSalDevengados.Guardar())
                    {
                        _Transaccion.RollBack();
                        return pMsg = _PreLiquidacionSalDevengados.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return pMsg = "Conexión inválida";
                }

                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return pMsg;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                Metodos.Save_Msg(this, ex.Message, "PreLiquidacionSalDevengados_Guardar");
                return ex.Message;
            }
        }

        /// <summary>
        /// Deletes one PreLiquidacionSalDevengados row. Only the four key fields are loaded into a
        /// fresh Cols; every other column stays at its default.
        /// </summary>
        public string PreLiquidacionSalDevengados_Eliminar(string pConexion, int Empresa, int Empleado, int Mes, int Ano)
        {
            try
            {
                _Transaccion.BeginTransaction();
                var pMsg = "";
                if (ValidarConexion(pConexion))
                {
                    _PreLiquidacionSalDevengados = new TPreLiquidacionSalDevengados(_Transaccion.Conexion);
                    _PreLiquidacionSalDevengados.Cols.Empresa = Empresa;
                    _PreLiquidacionSalDevengados.Cols.Empleado = Empleado;
                    _PreLiquidacionSalDevengados.Cols.Mes = Mes;
                    _PreLiquidacionSalDevengados.Cols.Ano = Ano;

                    // When Eliminar fails the rollback keeps the table unchanged and its MsgError
                    // becomes the result.
                    if (!_PreLiquidacionSalDevengados.Eliminar())
                    {
                        _Transaccion.RollBack();
                        return pMsg = _PreLiquidacionSalDevengados.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return pMsg = "Conexión inválida";
                }

                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return pMsg;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                Metodos.Save_Msg(this, ex.Message, "PreLiquidacionSalDevengados_Eliminar");
                return ex.Message;
            }
        }

        #endregion
        /// <summary>
        /// Runs CalcularLiquidacion in the RH process object, passing Empresa, Empleado, Fecha and
        /// TipoCambio through unchanged, and returns its ColsList. This method never returns a
        /// message string, so the list contents are the only thing the caller gets back.
        /// </summary>
        public List<TRegCalculoLiquidacion> CalcularLiquidacion(string pConexion, int Empresa, int Empleado,
            DateTime Fecha, decimal TipoCambio)
        {
            var lRegCalculoLiquidacion = new List<TRegCalculoLiquidacion>();
            try
            {
                _Transaccion.BeginTransaction();
                if (ValidarConexion(pConexion))
                {
                    // The process object is created on the transaction's connection so its reads
                    // run within the transaction just begun.
                    _TRH = new WELVAVEX.RH.TRH(_Transaccion.Conexion);
                    // When the calculation reports failure, the transaction is rolled back and the
                    // process object's ColsList is still returned as-is; the connection is not
                    // closed on this path.
                    if (!_TRH.CalcularLiquidacion(Empresa, Empleado, Fecha, TipoCambio))
                    {
                        _Transaccion.RollBack();
                        return _TRH.ColsList;
                    }
                    // On success the list returned is the process object's own ColsList.
                    lRegCalculoLiquidacion = _TRH.ColsList;
                }
                else
                {
                    _Transaccion.RollBack();
                }

                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                Metodos.Save_Msg(this, ex.Message, "CalcularLiquidacion");
            }
            // After an exception the caller receives the list as it stood: empty unless the
            // failure came after the assignment above.
            return lRegCalculoLiquidacion;
        }

        /// <summary>
        /// Liquidates one employee through TLiquidacion inside a transaction. The result of
        /// LiquidarEmpleado is not tested; it is turned into text with ToString and the transaction
        /// is committed regardless. The returned string is therefore that result's text rather than
        /// the empty-on-success convention of the other write methods.
        /// </summary>
        public string LiquidarEmpleado(string pConexion, int Empresa, int Empleado, string NombreCompleto,
            DateTime Fecha, bool ListaNegra, string UsuarioId)
        {
            try
            {
                _Transaccion.BeginTransaction();
                var pMsg = "";
                if (ValidarConexion(pConexion))
                {
                    _Liquidacion = new TLiquidacion(_Transaccion.Conexion);
                    // NombreCompleto, ListaNegra and UsuarioId are passed through unchanged; the
                    // caller receives the string form of whatever LiquidarEmpleado returns.
                    pMsg = _Liquidacion.LiquidarEmpleado(Empresa, Empleado, NombreCompleto, Fecha, ListaNegra, UsuarioId)
                        .ToString();
                    _Transaccion.Commit();
                    _Transaccion.Conexion.Close();
                }
                else
                {
                    _Transaccion.RollBack();
                    return pMsg = "Conexión inválida";
                }
                return pMsg;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                Metodos.Save_Msg(this, ex.Message, "LiquidarEmpleado");
                return ex.Message;
            }
        }

        /// <summary>
        /// Passes Empresa, Empleado, Numero, the Desde and Hasta dates and Version unchanged to the
        /// RH process's AnularVacaciones. An empty string means the work was committed; otherwise
        /// the process's MsgError is returned after a rollback.
        /// </summary>
        public string AnularVacaciones(string pConexion, int Empresa, int Empleado,
            int Numero, DateTime Desde, DateTime Hasta, string Version)
        {
            try
            {
                _Transaccion.BeginTransaction();
                var Msg = "";
                if (ValidarConexion(pConexion))
                {
                    _TRH = new WELVAVEX.RH.TRH(_Transaccion.Conexion);

                    // A false result leaves the explanation in _TRH.MsgError, which becomes the
                    // return value.
                    if (!_TRH.AnularVacaciones(Empresa, Empleado, Numero, Desde, Hasta, Version))
                    {
                        _Transaccion.RollBack();
                        return Msg = _TRH.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return Msg = "Conexión inválida";
                }

                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return Msg;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                Metodos.Save_Msg(this, ex.Message, "AnularVacaciones");
                return ex.Message;
            }
        }

        /// <summary>
        /// Runs RevaluacionCategoria for one category, or for every listed category when Categoria
        /// is zero or negative, all inside one transaction. IndMontoPorc, Valor, ChkMin, ChkMax,
        /// MSG and Usuario_id reach each call unchanged. Because all categories share the
        /// transaction, the first failure undoes the ones already done. For example, with
        /// categories 1, 2 and 3 and a failure on 2, nothing from 1 is kept and 3 is never tried.
        /// </summary>
        public string RevaluacionCategoria(string pConexion, int pEmpresa, int Categoria, string IndMontoPorc, decimal Valor, bool ChkMin, bool ChkMax, string MSG, string Usuario_id)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string Msg = "";
                if (ValidarConexion(pConexion))
                {
                    _TRH = new WELVAVEX.RH.TRH(_Transaccion.Conexion);

                    // Any positive id takes the single-category path; zero or a negative value
                    // takes the all-categories branch below.
                    if (Categoria > 0)
                    {
                        if (!_TRH.RevaluacionCategoria(pEmpresa, Categoria, IndMontoPorc, Valor, ChkMin, ChkMax, MSG, Usuario_id))
                        {
                            _Transaccion.RollBack();
                            return Msg = _TRH.MsgError;
                        }
                    }
                    else
                    {
                        // The category list is read through the transaction's connection,
                        // alongside the revaluation work.
                        _Categoria = new WELVAVEX.Planillas.TCategoria(_Transaccion.Conexion);
                        List<TRegCategoria> _lista = new List<TRegCategoria>();
                        // An empty ParamFilter is passed, so this listing is not narrowed by
                        // pEmpresa; pEmpresa only reaches the RevaluacionCategoria calls.
                        ParamFilter pParam = new ParamFilter();

                        if (_Categoria.Listar(pParam))
                        {
                            _lista = _Categoria.ColsList;

                            // Categories are processed in list order. If the list is empty,
                            // control falls through to Commit and an empty string comes back with
                            // nothing changed.
                            foreach (TRegCategoria Categoria_Verifacion in _lista)
                            {
                                if (!_TRH.RevaluacionCategoria(pEmpresa, Categoria_Verifacion.id, IndMontoPorc, Valor, ChkMin, ChkMax, MSG, Usuario_id))
                                {
                                    _Transaccion.RollBack();
                                    return Msg = _TRH.MsgError;
                                }
                            }
                        }
                        else
                        {
                            // A failed listing aborts before any category is touched and returns
                            // the listing's MsgError.
                            _Transaccion.RollBack();
                            return Msg = _Categoria.MsgError;
                        }
                       
                    }
                    
                }
                else
                {
                    _Transaccion.RollBack();
                    return Msg = "Conexión inválida";
                }

                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return Msg;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                Metodos.Save_Msg(this, ex.Message, "RevaluacionCategoria");
                return ex.Message;
            }
        }

        /// <summary>
        /// Runs AumentoRetroActivo from Desde for the given employee, or for every employee listed
        /// for Empresa with Tipo "A" when Empleado is zero or negative. Proposito, IndPorcMontoSal,
        /// Valor and Usuario_id pass unchanged to each call. Every employee shares one transaction,
        /// so one failure rolls back the changes already applied to earlier employees in the loop.
        /// </summary>
        public string AumentoRetroActivo(string pConexion, int Empresa, DateTime Desde, string Proposito, int Empleado, string IndPorcMontoSal, decimal Valor, string Usuario_id)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string Msg = "";
                if (ValidarConexion(pConexion))
                {
                    _TRH = new WELVAVEX.RH.TRH(_Transaccion.Conexion);

                    // Any positive Empleado selects the single-employee path.
                    if (Empleado > 0)
                    {
                        if (!_TRH.AumentoRetroActivo(Empresa, Desde, Proposito, Empleado, IndPorcMontoSal, Valor, Usuario_id))
                        {
                            _Transaccion.RollBack();
                            return Msg = _TRH.MsgError;
                        }
                    }
                    else
                    {
                        _Empleado = new WELVAVEX.Planillas.TEmpleado(_Transaccion.Conexion);
                        ParamFilter pParam = new ParamFilter();
                        pParam.Empresa = Empresa;
                        // Unlike the category branch, this listing is scoped to Empresa, and "A"
                        // is the Tipo value handed to the employee filter.
                        pParam.Tipo = "A";        
                        List<TRegEmpleado> _lista = new List<TRegEmpleado>();                        
                                               
                        if (_Empleado.Listar(pParam))
                        {
                            _lista = _Empleado.ColsList;

                            // Employees are handled in the order Listar returns them; each call
                            // receives that record's Empleado number.
                            foreach (TRegEmpleado Empleado_Verifacion in _lista )
                            {
                                // The first failing employee stops the loop, and its MsgError is
                                // returned after the whole batch is rolled back.
                                if (!_TRH.AumentoRetroActivo(Empresa, Desde, Proposito, Empleado_Verifacion.Empleado, IndPorcMontoSal, Valor, Usuario_id))
                                {
                                    _Transaccion.RollBack();
                                    return Msg = _TRH.MsgError ;
                                }
                            }
                        }
                        else
                        {
                            _Transaccion.RollBack();
                            // A failed employee listing aborts before any change is made.
                            return Msg = _Empleado.MsgError; 
                        }                       
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return Msg = "Conexión inválida";
                }

                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return Msg;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                Metodos.Save_Msg(this, ex.Message, "AumentoRetroActivo");
                return ex.Message;
            }
        }

        #region Recargos

        /// <summary>
        /// Looks up one Recargos row by empresa, empleado and numero. The contract matches the
        /// other lookups: the found record on success, otherwise a blank record whose MsgError
        /// explains the failure.
        /// </summary>
        public TRegRecargos Recargos_Consulta(string pConexion, int Empresa, int Empleado, int Numero)
        {
            var reg = new TRegRecargos();
            try
            {
                // Built before the connection check so the three key values can be placed in its
                // Cols.
                _Recargos = new TRecargos(_Transaccion.Conexion);
                if (ValidarConexion(pConexion))
                {
                    //Carga los parámetros
                    _Recargos.Cols.empresa = Empresa;
                    _Recargos.Cols.empleado = Empleado;
                    _Recargos.Cols.numero = Numero;
                   

                    // Note the lowercase key field names on TRegRecargos, unlike the PascalCase
                    // ones on the other records.
                    if (_Recargos.ListKey())
                        reg = _Recargos.Cols;
                    else
                        reg.MsgError = _Recargos.MsgError;
                }
                else
                    reg = new TRegRecargos
                    {
                        MsgError = "Conexión inválida"
                    };
                _Transaccion.Conexion.Close();
                return reg;
            }
            catch (Exception ex)
            {
                reg = new TRegRecargos();
                reg.MsgError = ex.Message;
                Metodos.Save_Msg(this, ex.Message, "Recargos_Consulta");
                return reg;
            }
        }

        /// <summary>
        /// Returns the Recargos rows matching pParam, with failures delivered as a single record
        /// carrying MsgError.
        /// </summary>
        public List<TRegRecargos> Recargos_Lista(string pConexion, ParamFilter pParam)
        {
            var pList = new List<TRegRecargos>();
            try
            {
                _Recargos = new TRecargos(_Transaccion.Conexion);
                if (ValidarConexion(pConexion))
                {
                    // On success the caller receives the table object's ColsList itself.
                    if (_Recargos.Listar(pParam))
                        pList = (_Recargos.ColsList);
                    else
                    {
                        var reg = new TRegRecargos();
                        reg.MsgError = _Recargos.MsgError;
                        pList.Add(reg);
                    }
                }
                else
                {
                    pList = new List<TRegRecargos>
                    {
                        new TRegRecargos {MsgError = "Conexión inválida"}
                    };
                }
                _Transaccion.Conexion.Close();
                return pList;
            }
            catch (Exception ex)
            {
                pList = new List<TRegRecargos>
                {
                    new TRegRecargos {MsgError = ex.Message}
                };
                Metodos.Save_Msg(this, ex.Message, "Recargos_Lista");
                return pList;
            }
        }
        /// <summary>
        /// Lists Recargos detail rows for Empresa filtered by the Estado text via
        /// ConsultarDetalleRecargoPorEstado. Errors follow the same one-record convention as
        /// Recargos_Lista.
        /// </summary>
        public List<TRegRecargos> Recargos_ConsultarDetalleRecargos(string pConexion, int Empresa, string Estado)
        {
            var pList = new List<TRegRecargos>();
            try
            {
                _Recargos = new TRecargos(_Transaccion.Conexion);
                if (ValidarConexion(pConexion))
                {
                    if (_Recargos.ConsultarDetalleRecargoPorEstado(Empresa,Estado))
                        pList = (_Recargos.ColsList);
                    else
                    {
                        var reg = new TRegRecargos();
                        reg.MsgError = _Recargos.MsgError;
                        pList.Add(reg);
                    }
                }
                else
                {
                    pList = new List<TRegRecargos>
                    {
                        new TRegRecargos {MsgError = "Conexión inválida"}
                    };
                }
                _Transaccion.Conexion.Close();
                return pList;
            }
            catch (Exception ex)
            {
                pList = new List<TRegRecargos>
                {
                    new TRegRecargos {MsgError = ex.Message}
                };
                Metodos.Save_Msg(this, ex.Message, "Recargos_ConsultarDetalleRecargos");
                return pList;
            }
        }

        /// <summary>
        /// Updates a Recargos row from the caller's record in a transaction. Returns an empty
        /// string on commit, or the error text after rollback.
        /// </summary>
        public string Recargos_Modificar(string pConexion, TRegRecargos pRecargos)
        {
            try
            {
                _Transaccion.BeginTransaction();
                var pMsg = "";
                if (ValidarConexion(pConexion))
                {
                    _Recargos = new TRecargos(_Transaccion.Conexion)
                    {
                        Cols = pRecargos
                    };

                    if (!_Recargos.Modificar())
                    {
                        _Transaccion.RollBack();
                        return pMsg = _Recargos.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return  pMsg = "Conexión inválida";
                }

                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return pMsg;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                Metodos.Save_Msg(this, ex.Message, "Recargos_Modificar");
                return ex.Message;
            }
        }

        /// <summary>
        /// Inserts the caller's Recargos record as a new row. This plain insert writes only the
        /// Recargos table; Recargos_GuardarDatos below is the variant that also writes the linked
        /// TAccionPersonal.
        /// </summary>
        public string Recargos_Guardar(string pConexion, TRegRecargos pRecargos)
        {
            try
            {
                _Transaccion.BeginTransaction();
                var pMsg = "";
                if (ValidarConexion(pConexion))
                {
                    _Recargos = new TRecargos(_Transaccion.Conexion)
                    {
                        Cols = pRecargos
                    };

                    if (!_Recargos.Guardar())
                    {
                        _Transaccion.RollBack();
                        return pMsg = _Recargos.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return pMsg = "Conexión inválida";
                }

                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return pMsg;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                Metodos.Save_Msg(this, ex.Message, "Recargos_Guardar");
                return ex.Message;
            }
        }

        /// <summary>
        /// Deletes one Recargos row. Only empresa, empleado and numero are set on a fresh Cols
        /// before Eliminar runs.
        /// </summary>
        public string Recargos_Eliminar(string pConexion, int Empresa, int Empleado, int Numero)
        {
            try
            {
                _Transaccion.BeginTransaction();
                var pMsg = "";
                if (ValidarConexion(pConexion))
                {
                    _Recargos = new TRecargos(_Transaccion.Conexion);
                    _Recargos.Cols.empresa = Empresa;
                    _Recargos.Cols.empleado = Empleado;
                    _Recargos.Cols.numero = Numero;


                    if (!_Recargos.Eliminar())
                    {
                        _Transaccion.RollBack();
                        return pMsg = _Recargos.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return pMsg = "Conexión inválida";
                }

                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return pMsg;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                // The log tag here carries a trailing space, so entries from this method appear
                // under that exact text.
                Metodos.Save_Msg(this, ex.Message, "Recargos_Eliminar ");
                return ex.Message;
            }
        }

        /// <summary>
        /// Saves a Recargos record together with its linked TAccionPersonal row in one transaction.
        /// It updates both when Modificar is true and creates both otherwise. Failures inside are
        /// raised as exceptions so a single catch rolls back both tables. The result is an empty
        /// string on success, or the failure text; nothing is logged through Metodos.Save_Msg.
        /// </summary>
        public string Recargos_GuardarDatos(string pConexion, TRegRecargos pRecargos, bool Modificar, string Comentario)
        {
            string pMsg = "";
            // The connection is checked before any transaction exists, so the invalid-connection
            // result needs no rollback.
            if (ValidarConexion(pConexion))
            {
                try
                {
                    // The three table objects are locals rather than the class fields, so this
                    // method leaves _Recargos untouched.
                    var T_Empleado = new WELVAVEX.Planillas.TEmpleado(_Transaccion.Conexion);
                    var T_AccionPersonal = new WELVAVEX.Planillas.TAccionPersonal(_Transaccion.Conexion);
                    var T_Recargos = new TRecargos(_Transaccion.Conexion);

                    _Transaccion.BeginTransaction();
                    if (Modificar)
                    {
                        // The stored row is reloaded by key so the count check and the later
                        // Modificar work from the database values, not the caller's copy; the
                        // ListKey result is not inspected.
                        T_Recargos.Cols.empresa = pRecargos.empresa;
                        T_Recargos.Cols.empleado = pRecargos.empleado;
                        T_Recargos.Cols.numero = pRecargos.numero;
                        T_Recargos.ListKey();
                        // The remaining planillas are the stored total minus those already
                        // applied. For example, 10 stored with 4 applied gives 6.
                        int numPlanillas = T_Recargos.Cols.Planillas - T_Recargos.Cols.Planillas_aplicadas;                       
                        
                        // The comparison is strict: a new Planillas of 7 passes against 6
                        // remaining, while 6 or fewer reaches the exception below.
                        if (pRecargos.Planillas > numPlanillas)
                        {
                            // The linked action is found by the same empresa, empleado and numero
                            // values and loaded first, so only Comentario and Fecha change on it.
                            T_AccionPersonal.cols.Empresa = pRecargos.empresa;
                            T_AccionPersonal.cols.Empleado_id = pRecargos.empleado;
                            T_AccionPersonal.cols.Numero = pRecargos.numero;
                            T_AccionPersonal.ListKey();
                            T_AccionPersonal.cols.Comentario = Comentario;
                            // Fecha is stored as text. In a .NET custom format the slash stands
                            // for the current culture's date separator, so the exact string
                            // depends on the running culture.
                            T_AccionPersonal.cols.Fecha = string.Format("{0:yyyy/MM/dd}", pRecargos.Desde);
                            if (!T_AccionPersonal.Modificar())
                            {
                                // Throwing routes the failure into the catch below, which rolls
                                // back the action and the Recargos changes together.
                                throw (new Exception(T_AccionPersonal.MsgError));
                            }

                            // Exactly six columns come from the caller (Desde, Planillas,
                            // Planillas_aplicadas, Tipo, Monto, Usuario_Modifica); every other
                            // column keeps its reloaded value.
                            T_Recargos.Cols.Desde = pRecargos.Desde;
                            T_Recargos.Cols.Planillas = pRecargos.Planillas;
                            T_Recargos.Cols.Planillas_aplicadas = pRecargos.Planillas_aplicadas;
                            T_Recargos.Cols.Tipo = pRecargos.Tipo;
                            T_Recargos.Cols.Monto = pRecargos.Monto;
                            T_Recargos.Cols.Usuario_Modifica = pRecargos.Usuario_Modifica;

                            if (!T_Recargos.Modificar())
                            {
                                throw (new Exception( T_Recargos.MsgError));
                            }
                        }
                        else
                        {
                            // Any Planillas value that does not exceed the remaining count ends
                            // here, with nothing written.
                            throw (new Exception("El numero de planillas no puede ser menor al aplicado"));
                        }
                    }                    
                    else
                    {
                        // The new action, with Tipo "REC" and Estado "A", is saved first because
                        // its Numero becomes the new Recargos row's numero.
                        T_AccionPersonal.cols.Empleado_id = pRecargos.empleado;
                        T_AccionPersonal.cols.Empresa = pRecargos.empresa;
                        T_AccionPersonal.cols.Comentario = Comentario;
                        T_AccionPersonal.cols.Tipo = "REC";
                        T_AccionPersonal.cols.Fecha = string.Format("{0:yyyy/MM/dd}", pRecargos.Desde);
                        T_AccionPersonal.cols.Estado= "A";

                        if (!T_AccionPersonal.Guardar())
                        {
                            throw (new Exception(T_AccionPersonal.MsgError));
                        }

                        // The caller's record becomes Cols. Any numero the caller supplied is
                        // replaced on the next line before Guardar runs.
                        T_Recargos.Cols = pRecargos;
                        // This relies on Guardar having filled cols.Numero for the new action; the
                        // two rows are tied together only through this number.
                        T_Recargos.Cols.numero = T_AccionPersonal.cols.Numero;

                        if (!T_Recargos.Guardar())
                        {
                            throw (new Exception( T_Recargos.MsgError));
                        }
                    }
                    // Commit and Close run only when both tables were written; the catch path
                    // rolls back without closing the connection.
                    _Transaccion.Commit();
                    _Transaccion.Conexion.Close();  
                }
                catch (Exception ex)
                {
                    _Transaccion.RollBack();
                    // The exception's message, including the planillas-count message above,
                    // becomes the returned text.
                    pMsg = ex.Message;
                }
            }
            else
            {
                pMsg = "Conexión inválida";
            }

           

            return pMsg;
        }



        #endregion

        #region Suspension
        /// <summary>
        /// Looks up one Suspension row by Empresa, Empleado and Numero. It returns the found
        /// record, or a blank record whose MsgError holds the reason.
        /// </summary>
        public TRegSuspension Suspension_Consulta(string pConexion, int Empresa, int Empleado, int Numero)
        {
            var reg = new TRegSuspension();
            try
            {
                _Suspension = new TSuspension(_Transaccion.Conexion);
                if (ValidarConexion(pConexion))
                {
                    //Carga los parámetros
                    _Suspension.Cols.Empresa = Empresa;
                    _Suspension.Cols.Empleado = Empleado;
                    _Suspension.Cols.Numero = Numero;
                   

                    // ListKey's bool decides between handing back the table object's Cols and
                    // copying only its MsgError.
                    if (_Suspension.ListKey())
                        reg = _Suspension.Cols;
                    else
                        reg.MsgError = _Suspension.MsgError;
                }
                else
                    reg = new TRegSuspension
                    {
                        MsgError = "Conexión inválida"
                    };
                _Transaccion.Conexion.Close();
                return reg;
            }
            catch (Exception ex)
            {
                reg = new TRegSuspension();
                reg.MsgError = ex.Message;
                Metodos.Save_Msg(this, ex.Message, "Suspension_Consulta");
                return reg;
            }
        }

        /// <summary>
        /// Returns the Suspension rows matching pParam, with failures delivered as a single record
        /// carrying MsgError.
        /// </summary>
        public List<TRegSuspension> Suspension_Lista(string pConexion, ParamFilter pParam)
        {
            var pList = new List<TRegSuspension>();
            try
            {
                _Suspension = new TSuspension(_Transaccion.Conexion);
                if (ValidarConexion(pConexion))
                {
                    if (_Suspension.Listar(pParam))
                        pList = (_Suspension.ColsList);
                    else
                    {
                        var reg = new TRegSuspension();
                        reg.MsgError = _Suspension.MsgError;
                        pList.Add(reg);
                    }
                }
                else
                {
                    pList = new List<TRegSuspension>
                    {
                        new TRegSuspension {MsgError = "Conexión inválida"}
                    };
                }
                _Transaccion.Conexion.Close();
                return pList;
            }
            catch (Exception ex)
            {
                pList = new List<TRegSuspension>
                {
                    new TRegSuspension {MsgError = ex.Message}
                };
                Metodos.Save_Msg(this, ex.Message, "Suspension_Lista");
                return pList;
            }
        }
        /// <summary>
        /// Lists Suspension detail rows through ConsultarDetalleSuspensionPorEstado, which takes
        /// the whole pParam filter rather than separate values. Errors follow the one-record
        /// convention.
        /// </summary>
        public List<TRegSuspension> Suspension_ConsultarDetalleSuspensionPorEstado(string pConexion, ParamFilter pParam)
        {
            var pList = new List<TRegSuspension>();
            try
            {
                _Suspension = new TSuspension(_Transaccion.Conexion);
                if (ValidarConexion(pConexion))
                {
                    if (_Suspension.ConsultarDetalleSuspensionPorEstado(pParam))
                        pList = (_Suspension.ColsList);
                    else
                    {
                        var reg = new TRegSuspension();
                        reg.MsgError = _Suspension.MsgError;
                        pList.Add(reg);
                    }
                }
                else
                {
                    pList = new List<TRegSuspension>
                    {
                        new TRegSuspension {MsgError = "Conexión inválida"}
                    };
                }
                _Transaccion.Conexion.Close();
                return pList;
            }
            catch (Exception ex)
            {
                pList = new List<TRegSuspension>
                {
                    new TRegSuspension {MsgError = ex.Message}
                };
                Metodos.Save_Msg(this, ex.Message, "Suspension_ConsultarDetalleSuspensionPorEstado");
                return pList;
            }
        }

        /// <summary>
        /// Lists Suspension header rows for Empresa filtered by Estado and TipoAccion through
        /// ConsultaSuspensionEncabezado. Errors arrive as a single record carrying MsgError.
        /// </summary>
        public List<TRegSuspension> Suspension_ConsultarSuspensionEncabezado(string pConexion, int Empresa, string Estado, string TipoAccion)
        {
            var pList = new List<TRegSuspension>();
            try
            {
                _Suspension = new TSuspension(_Transaccion.Conexion);
                if (ValidarConexion(pConexion))
                {
                    // On success the result is the table object's ColsList; on failure its
                    // MsgError is wrapped in a one-record list.
                    if (_Suspension.ConsultaSuspensionEncabezado(Empresa,Estado,TipoAccion))
                        pList = (_Suspension.ColsList);
                    else
                    {
                        var reg = new TRegSuspension();
                        reg.MsgError = _Suspension.MsgError;
                        pList.Add(reg);
                    }
                }
                else
                {
                    pList = new List<TRegSuspension>
                    {
                        new TRegSuspension {MsgError = "Conexión inválida"}
                    };
                }
                _Transaccion.Conexion.Close();
                return pList;
            }
            catch (Exception ex)
            {
                pList = new List<TRegSuspension>
                {
                    new TRegSuspension {MsgError = ex.Message}
                };
                Metodos.Save_Msg(this, ex.Message, "Suspension_ConsultarSuspensionEncabezado");
                return pList;
            }
        }

        /// <summary>
        /// Updates a Suspension row from the caller's record within a transaction. Returns an empty
        /// string on commit, or the error text after rollback.
        /// </summary>
        public string Suspension_Modificar(string pConexion, TRegSuspension pSuspension)
        {
            try
            {
                _Transaccion.BeginTransaction();
                var pMsg = "";
                if (ValidarConexion(pConexion))
                {
                    _Suspension = new TSuspension(_Transaccion.Conexion)
                    {
                        Cols = pSuspension
                    };

                    // A failed update rolls back and returns the table object's MsgError without
                    // closing the connection.
                    if (!_Suspension.Modificar())
                    {
                        _Transaccion.RollBack();
                        return pMsg = _Suspension.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return  pMsg = "Conexión inválida";
                }

                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return pMsg;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                Metodos.Save_Msg(this, ex.Message, "Suspension_Modificar");
                return ex.Message;
            }
        }

        #endregion
    }
}
