/*
 * Provides the business-layer operations on garnishment ranges, accumulated-vacation ranges,
 * current salary records, salary advances and sections, all as members of one partial class. They
 * share the inherited _Transaccion and the entity fields (_RangosEmbargo, _RangoVacAcum,
 * _SalarioActual, _SalarioAdelanto, _Secciones, _Empleado). Each call overwrites whatever the
 * previous call left in those fields. Write methods call BeginTransaction, then test
 * ValidarConexion(pConexion), build an entity object on _Transaccion.Conexion, fill its Cols or
 * key fields, and let the boolean result of Guardar, Modificar, Eliminar or a related call choose
 * between RollBack and Commit. Read methods skip BeginTransaction and close the connection after
 * Listar or ListKey. Exceptions raised inside the try blocks are caught and logged through
 * Save_Msg with a method tag; writes return the message as a string, and reads return it in a
 * record's MsgError.
 */
using System;
using System.Collections.Generic;

using WELVAVEX.Planillas;
using WELVAVEX.AccesoTablas;
using WELVAVEX.AccesoDatos;
using Welvavex.Parametros;
using WELVAVEX.Generales;
using WELVAVEX.Seguridad;
using WELVAVEX.Mensajes;
using System.Data.SqlClient;

namespace WELVAVEX.ControlBusiness
{  
    public partial class TPlanilla : TControlBusiness
    {
        #region Métodos RangosEmbargos
        /// <summary>
        /// Listing methods never begin a transaction. Errors come back as a single record whose
        /// MsgError holds the message, so callers must check MsgError rather than the list count.
        /// </summary>
        public List<TRegRangosEmbargo> RangosEmbargo_Listar(string pConexion, ParamFilter pParam)
        {
            // The list starts empty so the error branches can append one record to it; on success
            // the variable is replaced by ColsList instead of being filled item by item.
            List<TRegRangosEmbargo> result = new List<TRegRangosEmbargo>();
            try
            {
                // The caller's pConexion is checked before any entity object is built, so an
                // invalid connection never reaches the data layer and yields the fixed "Conexión
                // inválida" record.
                if (ValidarConexion(pConexion))
                {
                    // The entity object is bound to the transaction's connection, so the query
                    // runs on whatever connection _Transaccion currently holds.
                    _RangosEmbargo = new TRangosEmbargo(_Transaccion.Conexion);
                    if (_RangosEmbargo.Listar(pParam))
                    {
                        // A successful Listar returns the entity's ColsList. A filter that matches
                        // nothing therefore gives an empty list with no error record.
                        result = _RangosEmbargo.ColsList;
                    }
                    else
                    {
                        // The error record carries only MsgError; all its other fields keep their
                        // default values, so callers must not read them as data.
                        TRegRangosEmbargo error = new TRegRangosEmbargo();
                        error.MsgError = _RangosEmbargo.MsgError;
                        result.Add(error);
                    }
                }
                else
                {
                    TRegRangosEmbargo error = new TRegRangosEmbargo();
                    error.MsgError = "Conexión inválida";
                    result.Add(error);
                }
                // The connection is closed on every non-exception path, including the
                // invalid-connection branch.
                _Transaccion.Conexion.Close();
                return result;
            }
            catch (Exception ex)
            {
                // The exception path builds the same single-record shape as a failed Listar, with
                // the exception text in MsgError, after calling RollBack.
                _Transaccion.RollBack();
                TRegRangosEmbargo error = new TRegRangosEmbargo();
                error.MsgError = ex.Message;
                result.Add(error);
                // Save_Msg receives this instance, the exception text and a tag naming the method;
                // the trailing space is part of the tag string.
                WELVAVEX.Mensajes.Metodos.Save_Msg(this, ex.Message, "RangosEmbargo_Listar ");
                return result;
            }
        }

        /// <summary>
        /// Write methods return an empty string on success and the error text otherwise; every path
        /// that fails rolls back before returning.
        /// </summary>
        public string RangosEmbargo_Guardar(string pConexion, TRegRangosEmbargo pRangosEmbargo)
        {
            try
            {
                // BeginTransaction runs before ValidarConexion. Every early exit, including the
                // invalid-connection branch, therefore calls RollBack before returning.
                _Transaccion.BeginTransaction();
                string result = "";
                if (ValidarConexion(pConexion))
                {
                    _RangosEmbargo = new TRangosEmbargo(_Transaccion.Conexion);
                    // Cols receives the caller's record whole, so Guardar stores exactly the
                    // fields the caller filled, including the Desde value returned below.
                    _RangosEmbargo.Cols = pRangosEmbargo;
                    if (!_RangosEmbargo.Guardar())
                    {
                        _Transaccion.RollBack();
                        // Setting result inside the return statement sends the error text back and
                        // skips both Commit and Close.
                        return result = _RangosEmbargo.MsgError;
                    }
                    // On success the caller receives the Desde value of the saved range as text
                    // instead of an empty string; an error returns the message.
                    result = _RangosEmbargo.Cols.Desde.ToString();
                }
                else
                {
                    _Transaccion.RollBack();
                    return result = "Conexión inválida";
                }

                // Commit runs before Close, so the inserted range is committed before the
                // connection is released.
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return result;
            }
            catch (Exception ex)
            {
                // Any exception in the try, including one from Commit, ends here; the caller gets
                // ex.Message, a non-empty string like the MsgError branches.
                _Transaccion.RollBack();
                WELVAVEX.Mensajes.Metodos.Save_Msg(this, ex.Message, "RangosEmbargo_Guardar ");
                return ex.Message;
            }
        }

        /// <summary>
        /// Inserts or updates a whole list of garnishment ranges in one transaction. It returns an
        /// empty string when every item succeeds, or the first error message otherwise.
        /// </summary>
        public string RangosEmbargo_GuardarLista(string pConexion, List<TRegRangosEmbargo> pListRangosEmbargo)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string result = "";
                if (ValidarConexion(pConexion))
                {
                    // Each item is looked up by Consecutivo: an existing key is updated, a new one
                    // inserted. The whole list shares one transaction, so the first failure undoes
                    // every earlier item.
                    foreach (TRegRangosEmbargo pRangosEmbargo in pListRangosEmbargo)
                    {

                        // A fresh instance per item keeps the Cols of one lookup from leaking into
                        // the next.
                        _RangosEmbargo = new TRangosEmbargo(_Transaccion.Conexion);
                        // Only Consecutivo is set before ListKey, so existing ranges are matched
                        // by Consecutivo here, whereas RangosEmbargo_Eliminar identifies a range
                        // by Desde.
                        _RangosEmbargo.Cols.Consecutivo = pRangosEmbargo.Consecutivo;
                        // ListKey's true/false decides update versus insert. For example, items
                        // with Consecutivo 1 (stored) and 5 (not stored) produce one Modificar and
                        // one Guardar, committed together.
                        if (_RangosEmbargo.ListKey())
                        {
                            // Cols is replaced only after ListKey, so the lookup result is
                            // overwritten by the incoming values before the update.
                            _RangosEmbargo.Cols = pRangosEmbargo;
                            // Modificar works on the incoming item's values, so its key fields
                            // must match the stored row that ListKey just found.
                            if (!_RangosEmbargo.Modificar())
                            {
                                _Transaccion.RollBack();
                                return result = _RangosEmbargo.MsgError;
                            }
                        }
                        else
                        {
                            // When ListKey finds no row, the incoming item is inserted as given; a
                            // Consecutivo with no stored row leads to this branch.
                            _RangosEmbargo.Cols = pRangosEmbargo;
                            if (!_RangosEmbargo.Guardar())
                            {
                                _Transaccion.RollBack();
                                return result = _RangosEmbargo.MsgError;
                            }
                        }
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return result = "Conexión inválida";
                }

                // An empty list skips the loop entirely, so the method commits a transaction with
                // no changes and returns "".
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return result;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                WELVAVEX.Mensajes.Metodos.Save_Msg(this, ex.Message, "RangosEmbargo_GuardarLista ");
                return ex.Message;
            }
        }

        /// <summary>
        /// Overwrites a stored garnishment range with the caller's record. Success returns "",
        /// unlike RangosEmbargo_Guardar, which returns Desde as text.
        /// </summary>
        public string RangosEmbargo_Modificar(string pConexion, TRegRangosEmbargo pRangosEmbargo)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string result = "";
                if (ValidarConexion(pConexion))
                {
                    _RangosEmbargo = new TRangosEmbargo(_Transaccion.Conexion);
                    // The whole record replaces Cols, so Modificar uses the key and values exactly
                    // as the caller supplied them.
                    _RangosEmbargo.Cols = pRangosEmbargo;
                    if (!_RangosEmbargo.Modificar())
                    {
                        _Transaccion.RollBack();
                        return result = _RangosEmbargo.MsgError;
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
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                WELVAVEX.Mensajes.Metodos.Save_Msg(this, ex.Message, "RangosEmbargo_Modificar ");
                return ex.Message;
            }
        }

        /// <summary>
        /// Deletes one garnishment range identified by its Desde value. It returns "" on success or
        /// the error text, rolling back on failure.
        /// </summary>
        public string RangosEmbargo_Eliminar(string pConexion, decimal pDesde)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string result = "";
                if (ValidarConexion(pConexion))
                {
                    _RangosEmbargo = new TRangosEmbargo(_Transaccion.Conexion);
                    // Only Desde is set, so Desde is the key used to find the range to delete.
                    _RangosEmbargo.Cols.Desde = pDesde;
                    if (!_RangosEmbargo.Eliminar())
                    {
                        _Transaccion.RollBack();
                        return result = _RangosEmbargo.MsgError;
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
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                WELVAVEX.Mensajes.Metodos.Save_Msg(this, ex.Message, "RangosEmbargo_Eliminar ");
                return ex.Message;
            }
        }
        #endregion

        #region Métodos Rangos vacaciones acumuladas
        /// <summary>
        /// Returns -1 when the connection is invalid or an exception occurs, so -1 cannot be told
        /// apart from a real count of that value by the caller.
        /// </summary>
        public int RangosVacAcum_CantidadAcumula(string pConexion)
        {
            // The initial 0 is always overwritten: by CantidadAcumula's count, or by -1 for an
            // invalid connection or an exception.
            int result = 0;
            try
            {
                if (ValidarConexion(pConexion))
                {
                    _RangoVacAcum = new TRangosVacacionesAcumuladas(_Transaccion.Conexion);
                    // The value from CantidadAcumula is passed to the caller unchanged, with no
                    // check of its own.
                    result = _RangoVacAcum.CantidadAcumula();
                }
                else
                {
                    result = -1;
                }
                _Transaccion.Conexion.Close();
                return result;
            }
            catch (Exception ex)
            {
                // The exception path calls RollBack and sets -1, then logs the message; no error
                // text reaches the caller, only the -1.
                _Transaccion.RollBack();
                result = -1;
                WELVAVEX.Mensajes.Metodos.Save_Msg(this, ex.Message, "RangosVacAcum_CantidadAcumula");
                return result;
            }
        }

        /// <summary>
        /// Has the same shape as RangosEmbargo_Listar: a failed Listar or an invalid connection
        /// becomes a single record whose MsgError holds the message.
        /// </summary>
        public List<TRegRangosVacacionesAcumuladas> RangosVacAcum_Listar(string pConexion, ParamFilter pParam)
        {
            List<TRegRangosVacacionesAcumuladas> result = new List<TRegRangosVacacionesAcumuladas>();
            try
            {
                if (ValidarConexion(pConexion))
                {
                    _RangoVacAcum = new TRangosVacacionesAcumuladas(_Transaccion.Conexion);
                    if (_RangoVacAcum.Listar(pParam))
                    {
                        // On success the entity's ColsList is returned; an empty match gives an
                        // empty list without any MsgError record.
                        result = _RangoVacAcum.ColsList;
                    }
                    else
                    {
                        TRegRangosVacacionesAcumuladas error = new TRegRangosVacacionesAcumuladas();
                        error.MsgError = _RangoVacAcum.MsgError;
                        result.Add(error);
                    }
                }
                else
                {
                    TRegRangosVacacionesAcumuladas error = new TRegRangosVacacionesAcumuladas();
                    error.MsgError = "Conexión inválida";
                    result.Add(error);
                }
                _Transaccion.Conexion.Close();
                return result;
            }
            catch (Exception ex)
            {
                // The exception text goes into a single error record appended to the list, after
                // RollBack and before logging.
                _Transaccion.RollBack();
                TRegRangosVacacionesAcumuladas error = new TRegRangosVacacionesAcumuladas();
                error.MsgError = ex.Message;
                result.Add(error);
                WELVAVEX.Mensajes.Metodos.Save_Msg(this, ex.Message, "RangosVacAcum_Listar");
                return result;
            }
        }

        /// <summary>
        /// Inserts one accumulated-vacation range and returns "" on success; the record goes to
        /// Guardar exactly as received.
        /// </summary>
        public string RangosVacAcum_Guardar(string pConexion, TRegRangosVacacionesAcumuladas RangosVacAcum)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string result = "";
                if (ValidarConexion(pConexion))
                {
                    _RangoVacAcum = new TRangosVacacionesAcumuladas(_Transaccion.Conexion);
                    _RangoVacAcum.Cols = RangosVacAcum;
                    if (!_RangoVacAcum.Guardar())
                    {
                        _Transaccion.RollBack();
                        return result = _RangoVacAcum.MsgError;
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
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                WELVAVEX.Mensajes.Metodos.Save_Msg(this, ex.Message, "RangosVacAcum_Guardar ");
                return ex.Message;
            }
        }

        /// <summary>
        /// Replaces every stored accumulated-vacation range with the given list in one transaction,
        /// returning "" on success or the first error message.
        /// </summary>
        public string RangosVacAcum_GuardarLista(string pConexion, List<TRegRangosVacacionesAcumuladas> pRangosVacAcum)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string result = "";
                if (ValidarConexion(pConexion))
                {
                    // One instance serves both the clearing call and every insert in the loop.
                    _RangoVacAcum = new TRangosVacacionesAcumuladas(_Transaccion.Conexion);
                    // Eliminar(true) clears the existing ranges before the loop, so the list
                    // replaces the whole table rather than merging into it; one failed insert
                    // rolls the clearing back as well.
                    if (_RangoVacAcum.Eliminar(true))
                    {
                        // An empty list leaves the table empty after commit, because the clearing
                        // has already run.
                        foreach (TRegRangosVacacionesAcumuladas RangosVacAcum in pRangosVacAcum)
                        {
                            // No ListKey lookup happens here, unlike the garnishment list save.
                            // Every item goes straight to Guardar because the table was cleared
                            // just before.
                            _RangoVacAcum.Cols = RangosVacAcum;
                            if (!_RangoVacAcum.Guardar())
                            {
                                _Transaccion.RollBack();
                                return result = _RangoVacAcum.MsgError;
                            }
                        }
                    }
                    else
                    {
                        _Transaccion.RollBack();
                        // A failed clearing stops the method before any insert; the rollback
                        // leaves the earlier ranges in place.
                        return result = _RangoVacAcum.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return result = "Conexión inválida";
                }

                // Commit makes the clear-and-reinsert visible as one change; before it, neither
                // the deletion nor the new rows are committed.
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return result;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                // The log tag reads RangosVacAcum_Guardar, so errors from the list save are logged
                // under the single-save name.
                WELVAVEX.Mensajes.Metodos.Save_Msg(this, ex.Message, "RangosVacAcum_Guardar ");
                return ex.Message;
            }
        }

        /// <summary>
        /// Updates one accumulated-vacation range from the caller's record, returning "" on success
        /// or the Modificar error text.
        /// </summary>
        public string RangosVacAcum_Modificar(string pConexion, TRegRangosVacacionesAcumuladas pRangoVacAcum)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string result = "";
                if (ValidarConexion(pConexion))
                {
                    _RangoVacAcum = new TRangosVacacionesAcumuladas(_Transaccion.Conexion);
                    // The caller's record replaces Cols whole, so the key Modificar uses comes
                    // from the fields the caller filled.
                    _RangoVacAcum.Cols = pRangoVacAcum;
                    if (!_RangoVacAcum.Modificar())
                    {
                        _Transaccion.RollBack();
                        return result = _RangoVacAcum.MsgError;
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
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                WELVAVEX.Mensajes.Metodos.Save_Msg(this, ex.Message, "RangosVacAcum_Modificar ");
                return ex.Message;
            }
        }

        /// <summary>
        /// Deletes the single accumulated-vacation range whose bounds are Desde and Hasta.
        /// </summary>
        public string RangosVacAcum_Eliminar(string pConexion, decimal Desde, decimal Hasta)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string result = "";
                if (ValidarConexion(pConexion))
                {
                    _RangoVacAcum = new TRangosVacacionesAcumuladas(_Transaccion.Conexion);
                    // Both bounds are set because the range is identified by the pair. For
                    // example, Desde 1 and Hasta 5 target only the row with exactly those two
                    // values.
                    _RangoVacAcum.Cols.Desde = Desde;
                    _RangoVacAcum.Cols.Hasta = Hasta;
                    // Eliminar(false) acts on the Desde/Hasta pair set just above, unlike the list
                    // save that clears everything with true.
                    if (!_RangoVacAcum.Eliminar(false))
                    {
                        _Transaccion.RollBack();
                        return result = _RangoVacAcum.MsgError;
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
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                WELVAVEX.Mensajes.Metodos.Save_Msg(this, ex.Message, "RangosVacAcum_Eliminar ");
                return ex.Message;
            }
        }
        #endregion

        #region Métodos Salario actual
        /// <summary>
        /// When no record matches the key, an empty record with no MsgError is returned, so "not
        /// found" and "found" differ only in the filled fields.
        /// </summary>
        public TRegSalarioActual SalarioActual_Consulta(string pConexion, int Empresa, int TipoPlanilla, int Empleado, int IngresoDeduccion, string Tipo)
        {
            // The result starts as an empty record and stays that way when ListKey finds nothing,
            // which is the not-found case.
            TRegSalarioActual result = new TRegSalarioActual();
            try
            {
                // The instance is created before the connection is validated, using whatever
                // connection the transaction holds at that moment.
                _SalarioActual = new TSalarioActual(_Transaccion.Conexion);
                if (ValidarConexion(pConexion))
                {
                    // The five arguments are copied into Cols as the lookup key; ListKey then
                    // fills the rest of Cols when a row matches.
                    _SalarioActual.Cols.Empresa = Empresa;
                    _SalarioActual.Cols.Empleado = Empleado;
                    _SalarioActual.Cols.IngresoDeduccion = IngresoDeduccion;
                    _SalarioActual.Cols.Tipo = Tipo;
                    _SalarioActual.Cols.TipoPlanilla = TipoPlanilla;
                    if (_SalarioActual.ListKey())
                    {
                        // result becomes the entity's Cols, the record that ListKey just filled.
                        result = _SalarioActual.Cols;
                    }
                }
                else
                {
                    // Only the invalid-connection branch and the exception path set MsgError; a
                    // failed ListKey does not.
                    TRegSalarioActual true_error = new TRegSalarioActual();
                    true_error.MsgError = "Conexión inválida";
                    result = true_error;
                }
                _Transaccion.Conexion.Close();
                return result;
            }
            catch (Exception ex)
            {   
                // This catch builds the error record and logs it without calling RollBack, unlike
                // the listing methods.
                TRegSalarioActual error = new TRegSalarioActual();
                error.MsgError = ex.Message;
                result = error;
                WELVAVEX.Mensajes.Metodos.Save_Msg(this, ex.Message, "SalarioActual_Consulta");
                return result;
            }
        }

        /// <summary>
        /// A Listar that returns false gives an empty list with no error record, unlike the other
        /// listing methods.
        /// </summary>
        public List<TRegSalarioActual> SalarioActual_Lista(string pConexion, ParamFilter pParam)
        {
            // The list starts empty and is returned as is when Listar returns false.
            List<TRegSalarioActual> result = new List<TRegSalarioActual>();
            try
            {   _SalarioActual = new TSalarioActual(_Transaccion.Conexion);
                if (ValidarConexion(pConexion))
                { 
                    // Only a true result replaces the list; there is no else branch, so Listar's
                    // MsgError is not passed on.
                    if (_SalarioActual.Listar(pParam))
                    {
                        result = _SalarioActual.ColsList;
                    }
                }
                else {
                    // The invalid-connection case wraps its error record in a new one-item list
                    // rather than appending to result.
                    TRegSalarioActual true_error = new TRegSalarioActual();
                    true_error.MsgError = "Conexión inválida";
                    result = new List<TRegSalarioActual>() { true_error };
                }
                _Transaccion.Conexion.Close();
                return result;
            }
            catch (Exception ex)
            {
                // The catch replaces result with a fresh one-item list, so nothing from a partial
                // query survives.
                TRegSalarioActual error = new TRegSalarioActual();
                error.MsgError = ex.Message;
                result = new List<TRegSalarioActual>() { error };
                WELVAVEX.Mensajes.Metodos.Save_Msg(this, ex.Message, "SalarioActual_Lista");
                return result;
            }
        }

        /// <summary>
        /// Updates the current-salary record for the preliquidation; the log tag reads
        /// SalarioActual_Modificar, so log entries for this method appear under that name.
        /// </summary>
        public string PreLiquidacionSalario_Modificar(string pConexion, TRegSalarioActual pSalarioActual)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string result = "";
                if (ValidarConexion(pConexion))
                {
                    //Modifica el registro en Salario actual.
                    _SalarioActual = new TSalarioActual(_Transaccion.Conexion);
                    _SalarioActual.Cols = pSalarioActual;
                    // A false result from Modificar rolls back and returns the entity's MsgError,
                    // skipping Commit.
                    if (!_SalarioActual.Modificar())
                    {
                        _Transaccion.RollBack();
                        return result = _SalarioActual.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return result = "Conexión inválida";
                }

                // Commit and Close run only on the success path; both failure branches above
                // return first.
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return result;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                WELVAVEX.Mensajes.Metodos.Save_Msg(this, ex.Message, "SalarioActual_Modificar");
                return ex.Message;
            }
        }

        /// <summary>
        /// Inserts one current-salary record from the caller's data and returns "" on success or an
        /// error message.
        /// </summary>
        public string SalarioActual_Guardar(string pConexion, TRegSalarioActual pSalarioActual)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string result = "";
                if (ValidarConexion(pConexion))
                {
                    _SalarioActual = new TSalarioActual(_Transaccion.Conexion);
                    // The caller's record replaces Cols whole, so Guardar inserts exactly the
                    // fields the caller set.
                    _SalarioActual.Cols = pSalarioActual;
                    // A failure here rolls back but does not return, so Commit below still runs
                    // after the rollback; callers see only the error message in result.
                    if (!_SalarioActual.Guardar())
                    {
                        _Transaccion.RollBack();
                        result = _SalarioActual.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    // The invalid-connection branch also sets result without returning, so it too
                    // reaches the Commit and Close below after its rollback.
                    result = "Conexión inválida";
                }

                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return result;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                WELVAVEX.Mensajes.Metodos.Save_Msg(this, ex.Message, "SalarioActual_Guardar");
                return ex.Message;
            }
        }

        /// <summary>
        /// Deletes one current-salary entry identified by the same five fields that
        /// SalarioActual_Consulta uses as its key.
        /// </summary>
        public string SalarioActual_Eliminar(string pConexion, int Empresa, int TipoPlanilla, int Empleado, int IngresoDeduccion, string Tipo)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string result = "";
                if (ValidarConexion(pConexion))
                {
                    _SalarioActual = new TSalarioActual(_Transaccion.Conexion);
                    // The five key fields are set one by one on a fresh Cols. The other fields
                    // keep their defaults, which the deletion does not need.
                    _SalarioActual.Cols.Empresa = Empresa;
                    _SalarioActual.Cols.TipoPlanilla = TipoPlanilla;
                    _SalarioActual.Cols.Empleado = Empleado;
                    _SalarioActual.Cols.IngresoDeduccion = IngresoDeduccion;
                    _SalarioActual.Cols.Tipo = Tipo;
                    // A failure here rolls back but does not return, so Commit below still runs
                    // after the rollback; the returned string carries the error message.
                    if (!_SalarioActual.Eliminar())
                    {
                        _Transaccion.RollBack();
                        result = _SalarioActual.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    // As in the save method, this branch falls through to Commit and Close,
                    // returning "Conexión inválida".
                    result = "Conexión inválida";
                }

                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return result;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                WELVAVEX.Mensajes.Metodos.Save_Msg(this, ex.Message, "SalarioActual_Eliminar ");
                return ex.Message;
            }
        }

        /// <summary>
        /// Deletes all current-salary entries of one employee in a company, then changes the
        /// employee's preliquidated state in the same transaction.
        /// </summary>
        public string SalarioActual_EliminarEmpleado(string pConexion, int Empresa, int Empleado)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string result = "";
                if (ValidarConexion(pConexion))
                {
                    _SalarioActual = new TSalarioActual(_Transaccion.Conexion);
                    _SalarioActual.Cols.Empresa = Empresa;
                    // Only Empresa and Empleado are set, so EliminarEmpleado works on the
                    // company/employee pair instead of the five-field key used by
                    // SalarioActual_Eliminar.
                    _SalarioActual.Cols.Empleado = Empleado;
                    // A failure here rolls back and returns the error message, so neither the
                    // employee status change nor Commit runs.
                    if (!_SalarioActual.EliminarEmpleado())
                    {
                        _Transaccion.RollBack();
                        return result = _SalarioActual.MsgError;
                    }
                    
                    // Runs in the same transaction as the salary deletion, so the employee's
                    // preliquidated state and the removed salary rows are committed or discarded
                    // together.
                    _Empleado = new TEmpleado(_Transaccion.Conexion);
                    // TEmpleado exposes its record as lowercase cols, unlike the other entity
                    // classes in this file, which use Cols.
                    _Empleado.cols.Empresa = Empresa;
                    _Empleado.cols.Empleado = Empleado;
                    // A false result rolls back both the status change and the salary deletion
                    // that preceded it in the same transaction.
                    if (!_Empleado.CambiarEstadoPreliquidado())
                    {
                        _Transaccion.RollBack();
                        return result = _Empleado.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    // This branch sets result instead of returning, so Commit and Close below
                    // still run after RollBack, and the caller receives "Conexión inválida".
                    result = "Conexión inválida";
                }

                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return result;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                // Logged under SalarioActual_Eliminar, so errors from this method share a tag with
                // the single-entry delete.
                WELVAVEX.Mensajes.Metodos.Save_Msg(this, ex.Message, "SalarioActual_Eliminar ");
                return ex.Message;
            }
        }
        #endregion 

        #region Métodos Salario Adelanto/Adelanto 2da Quincena
        /// <summary>
        /// Key is company, employee, payroll type and payroll number; all four must be set for
        /// ListKey to find the advance.
        /// </summary>
        public TRegSalarioAdelanto SalarioAdelanto_Consulta(string pConexion, int pEmpresa, int pEmpleado, int pTipoPlanilla, int pNumNomina)
        {
            // The result starts empty and is returned as is when ListKey finds no advance.
            TRegSalarioAdelanto result = new TRegSalarioAdelanto();
            try
            {
                _SalarioAdelanto = new TSalarioAdelanto(_Transaccion.Conexion);
                if (ValidarConexion(pConexion))
                {
                    _SalarioAdelanto = new TSalarioAdelanto(_Transaccion.Conexion);
                    _SalarioAdelanto.Cols.Empresa = pEmpresa;
                    _SalarioAdelanto.Cols.Empleado = pEmpleado;
                    _SalarioAdelanto.Cols.TipoPlanilla = pTipoPlanilla;
                    _SalarioAdelanto.Cols.NumNomina = pNumNomina;

                    // On a match ListKey fills Cols, which becomes the result; on a miss no
                    // MsgError is set.
                    if (_SalarioAdelanto.ListKey())
                    {
                        result = _SalarioAdelanto.Cols;
                    }
                }
                else
                {
                    TRegSalarioAdelanto error = new TRegSalarioAdelanto();
                    error.MsgError = "Conexión inválida";
                    result = error;
                }
                _Transaccion.Conexion.Close();
                return result;
            }
            catch (Exception ex)
            {
                // Like SalarioActual_Consulta, this catch records the exception in MsgError and
                // logs it without calling RollBack.
                TRegSalarioAdelanto error = new TRegSalarioAdelanto();
                error.MsgError = ex.Message;
                result = error;
                WELVAVEX.Mensajes.Metodos.Save_Msg(this, ex.Message, "SalarioAdelanto_Consulta ");
                return result;
            }
        }

        /// <summary>
        /// Lists the advances of one payroll, filtered by company, payroll type and payroll number,
        /// without an employee.
        /// </summary>
        public List<TRegSalarioAdelanto> SalarioAdelantoNomina_Listar(string pConexion, int pEmpresa, int pTipoPlanilla, int pNumNomina)
        {
            // The list starts empty; the error branches add a single record carrying MsgError.
            List<TRegSalarioAdelanto> result = new List<TRegSalarioAdelanto>();
            try
            {
                if (ValidarConexion(pConexion))
                {                    
                    _SalarioAdelanto = new TSalarioAdelanto(_Transaccion.Conexion);
                    _SalarioAdelanto.Cols.Empresa = pEmpresa;
                    _SalarioAdelanto.Cols.TipoPlanilla = pTipoPlanilla;
                    _SalarioAdelanto.Cols.NumNomina = pNumNomina;
                    
                    // ListarNomina takes no ParamFilter; it reads the three key fields set just
                    // above from Cols.
                    if (_SalarioAdelanto.ListarNomina())
                    {
                        // The entity's ColsList holds the advances of the payroll; a payroll with
                        // no advances returns an empty list.
                        result = _SalarioAdelanto.ColsList;
                    }
                    else
                    {
                        TRegSalarioAdelanto error = new TRegSalarioAdelanto();
                        error.MsgError = _SalarioAdelanto.MsgError;
                        result.Add(error);
                    }
                }
                else
                {
                    TRegSalarioAdelanto error = new TRegSalarioAdelanto();
                    error.MsgError = "Conexión inválida";
                    result.Add(error);
                }
                _Transaccion.Conexion.Close();
                return result;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                TRegSalarioAdelanto error = new TRegSalarioAdelanto();
                error.MsgError = ex.Message;
                result.Add(error);
                WELVAVEX.Mensajes.Metodos.Save_Msg(this, ex.Message, "SalarioAdelantoNomina_Listar ");
                return result;
            }
        }

        /// <summary>
        /// Lists advances by a general ParamFilter, reporting errors as a single record with
        /// MsgError, as the other listing methods do.
        /// </summary>
        public List<TRegSalarioAdelanto> SalarioAdelanto_Listar(string pConexion, ParamFilter pParam)
        {
            List<TRegSalarioAdelanto> result = new List<TRegSalarioAdelanto>();
            try
            {
                if (ValidarConexion(pConexion))
                {
                    _SalarioAdelanto = new TSalarioAdelanto(_Transaccion.Conexion);
                    if (_SalarioAdelanto.Listar(pParam))
                    {
                        result = _SalarioAdelanto.ColsList;
                    }
                    else
                    {
                        TRegSalarioAdelanto error = new TRegSalarioAdelanto();
                        error.MsgError = _SalarioAdelanto.MsgError;
                        result.Add(error);
                    }
                }
                else
                {
                    // The invalid-connection record is appended to the still-empty list, so the
                    // caller gets exactly one element.
                    TRegSalarioAdelanto _RegSalarioAdelanto = new TRegSalarioAdelanto();
                    _RegSalarioAdelanto.MsgError = "Conexión inválida";
                    result.Add(_RegSalarioAdelanto);
                }
                _Transaccion.Conexion.Close();
                return result;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                TRegSalarioAdelanto error = new TRegSalarioAdelanto();
                error.MsgError = ex.Message;
                result.Add(error);
                WELVAVEX.Mensajes.Metodos.Save_Msg(this, ex.Message, "SalarioAdelanto_Listar ");
                return result;
            }
        }

        /// <summary>
        /// Inserts one salary advance from the caller's record, returning "" on success or the
        /// Guardar error text.
        /// </summary>
        public string SalarioAdelanto_Guardar(string pConexion, TRegSalarioAdelanto pSalarioAdelanto)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string result = "";
                if (ValidarConexion(pConexion))
                {
                    _SalarioAdelanto = new TSalarioAdelanto(_Transaccion.Conexion);
                    // The caller's record replaces Cols whole before Guardar, so every field
                    // reaches the insert as supplied.
                    _SalarioAdelanto.Cols = pSalarioAdelanto;
                    if (!_SalarioAdelanto.Guardar())
                    {
                        _Transaccion.RollBack();
                        return result = _SalarioAdelanto.MsgError;
                    }
                    // The success result stays empty, unlike the garnishment-range save that
                    // returns Desde.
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
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                WELVAVEX.Mensajes.Metodos.Save_Msg(this, ex.Message, "SalarioAdelanto_Guardar ");
                return ex.Message;
            }
        }

        /// <summary>
        /// Overwrites one salary advance with the caller's record, returning "" on success or the
        /// Modificar error text.
        /// </summary>
        public string SalarioAdelanto_Modificar(string pConexion, TRegSalarioAdelanto pSalarioAdelanto)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string result = "";
                if (ValidarConexion(pConexion))
                {
                    _SalarioAdelanto = new TSalarioAdelanto(_Transaccion.Conexion);
                    // The whole record replaces Cols, so the key used by Modificar is whatever the
                    // caller put in it.
                    _SalarioAdelanto.Cols = pSalarioAdelanto;
                    if (!_SalarioAdelanto.Modificar())
                    {
                        _Transaccion.RollBack();
                        return result = _SalarioAdelanto.MsgError;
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
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                WELVAVEX.Mensajes.Metodos.Save_Msg(this, ex.Message, "SalarioAdelanto_Modificar ");
                return ex.Message;
            }
        }

        /// <summary>
        /// Changes only the amount of each advance through ModificarValor, not the full record.
        /// </summary>
        public string SalarioAdelantoValor_Modificar(string pConexion, List<TRegSalarioAdelanto> pSalarioAdelanto)
        {
            try
            {
                // A single transaction covers the whole list, so the changed amounts are committed
                // all at once at the end or not at all.
                _Transaccion.BeginTransaction();
                string result = "";
                if (ValidarConexion(pConexion))
                {
                    _SalarioAdelanto = new TSalarioAdelanto(_Transaccion.Conexion);
                    // One instance serves the whole list; each record is assigned in turn, and any
                    // failure rolls back all values changed so far.
                    foreach (TRegSalarioAdelanto salarioAdelanto in pSalarioAdelanto)
                    {
                        // After the loop, Cols holds the last record of the list, because each
                        // item replaces the previous one.
                        _SalarioAdelanto.Cols = salarioAdelanto;
                        if (!_SalarioAdelanto.ModificarValor())
                        {
                            _Transaccion.RollBack();
                            return result = _SalarioAdelanto.MsgError;
                        }
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return result = "Conexión inválida";
                }

                // An empty list skips the loop and commits a transaction with no changes,
                // returning "".
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return result;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                WELVAVEX.Mensajes.Metodos.Save_Msg(this, ex.Message, "SalarioAdelantoValor_Modificar ");
                return ex.Message;
            }
        }

        /// <summary>
        /// Deletes one salary advance identified by company, employee, payroll type and payroll
        /// number, the same key SalarioAdelanto_Consulta uses.
        /// </summary>
        public string SalarioAdelanto_Eliminar(string pConexion, int pEmpresa, int pEmpleado, int pTipoPlanilla, int pNumNomina)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string result = "";
                if (ValidarConexion(pConexion))
                {
                    _SalarioAdelanto = new TSalarioAdelanto(_Transaccion.Conexion);
                    // The four key fields are set on a fresh Cols; the fields left at their
                    // defaults play no part in identifying the row.
                    _SalarioAdelanto.Cols.Empresa = pEmpresa;
                    _SalarioAdelanto.Cols.Empleado = pEmpleado;                    
                    _SalarioAdelanto.Cols.TipoPlanilla = pTipoPlanilla;
                    _SalarioAdelanto.Cols.NumNomina = pNumNomina;

                    // A false result from Eliminar rolls back and returns the entity's MsgError,
                    // skipping Commit and Close.
                    if (!_SalarioAdelanto.Eliminar())
                    {
                        _Transaccion.RollBack();
                        return result = _SalarioAdelanto.MsgError;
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
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                WELVAVEX.Mensajes.Metodos.Save_Msg(this, ex.Message, "SalarioAdelanto_Eliminar ");
                return ex.Message;
            }
        }
        #endregion

        #region Métodos Secciones
        /// <summary>
        /// Key is company, area, department and id; a miss returns an empty record without
        /// MsgError.
        /// </summary>
        public TRegSecciones Secciones_Consulta(string pConexion, int pEmpresa, int pArea, int pDepto, int pid)
        {
            // The result starts as an empty record; it is returned unchanged when no section
            // matches the four-part key.
            TRegSecciones result = new TRegSecciones();
            try
            {
                _Secciones = new TSecciones(_Transaccion.Conexion);
                if (ValidarConexion(pConexion))
                {
                    _Secciones = new TSecciones(_Transaccion.Conexion);
                    // Company, area, department and id are copied into Cols so that ListKey can
                    // find the section and fill the rest of Cols.
                    _Secciones.Cols.Empresa = pEmpresa;
                    _Secciones.Cols.Area = pArea;
                    _Secciones.Cols.Depto = pDepto;
                    _Secciones.Cols.id = pid;
                    if (_Secciones.ListKey())
                    {
                        // On a match the entity's Cols, now filled by ListKey, becomes the
                        // returned record.
                        result = _Secciones.Cols;
                    }
                }
                else
                {
                    TRegSecciones error = new TRegSecciones();
                    error.MsgError = "Conexión inválida";
                    result = error;
                }
                _Transaccion.Conexion.Close();
                return result;
            }
            catch (Exception ex)
            {
                // The exception path returns a record with only MsgError set and logs the message.
                // No RollBack is called here, as in the other key lookups.
                TRegSecciones error = new TRegSecciones();
                error.MsgError = ex.Message;
                result = error;
                WELVAVEX.Mensajes.Metodos.Save_Msg(this, ex.Message, "Secciones_Consulta ");
                return result;
            }
        }
        #endregion
    }    
}
