/*
 * Runs business operations for employee incapacity, liquidation, permission, surcharge and
 * pre-liquidation records against the shared _Transaccion connection. Each public method does its
 * work only when ValidarConexion(pConexion) returns true. It builds table-access objects on
 * _Transaccion.Conexion, fills their Cols with key or field values and calls a data operation.
 * Writes run between BeginTransaction and Commit and return an empty string on success or an error
 * text otherwise. Reads return records or lists whose MsgError carries any failure, and caught
 * exceptions are logged through Metodos.Save_Msg under a method label.
 */
using WELVAVEX.AccesoTablas;
using WELVAVEX.Mensajes;
using WELVAVEX.Planillas;
using WELVAVEX.RH;
using System;
using System.Collections.Generic;
using System.Linq;
using WELVAVEX.Reportes;

namespace WELVAVEX.ControlBusiness
{
    public partial class TRH : TControlBusiness
    {
        /// <summary>
        /// Annuls an incapacity by writing state "N" in one transaction and returns "" on success
        /// or the error text. The Version argument picks the tables. "V" updates the incapacity
        /// row, the matching personnel action and the employee's Incapacitado flag. Any other value
        /// annuls the periodic-action header and its detail rows, and deletes the incapacity rows
        /// linked to those details.
        /// </summary>
        public string Incapacidad_Anular(string pConexion, int Empresa, int Empleado, int Numero, string Version, string Usuario)
        {
            string _return = "";
            // The state code written into every table this method touches, so all changed records
            // carry the same annulled value.
            string _EstadoAnular = "N";
            try
            {
                if (ValidarConexion(pConexion))
                {
                    // All table objects below are created on _Transaccion.Conexion after the
                    // transaction begins. Every failing step leads to RollBack, so the updates are
                    // committed together or not at all.
                    _Transaccion.BeginTransaction();
                    _Incapacidad = new TIncapacidad(_Transaccion.Conexion);
                    _AccionPeriodicoEncabezado = new TAccionPeriodicoEncabezado(_Transaccion.Conexion);
                    _AccionPeriodicoDetalle = new TAccionPeriodicoDetalle(_Transaccion.Conexion);
                    _AccionPer = new TAccionPersonal(_Transaccion.Conexion);
                    _Empleado = new TEmpleado(_Transaccion.Conexion);
                    if (Version == "V")
                    {
                        _Incapacidad.Cols.Empresa = Empresa;
                        _Incapacidad.Cols.Empleado = Empleado;
                        _Incapacidad.Cols.Numero = Numero;
                        _Incapacidad.Cols.Estado = _EstadoAnular;
                        _Incapacidad.Cols.Usuario_Modifica = Usuario;
                        // Each step here throws on failure instead of returning, so the catch
                        // block rolls back the earlier updates in this branch and logs the
                        // message.
                        if (!_Incapacidad.ModificarEstado()) throw new Exception(_Incapacidad.MsgError);

                        // The personnel action is addressed by the same Empresa, Empleado and
                        // Numero as the incapacity, but its employee key column is Empleado_id and
                        // its fields sit under the lowercase cols property.
                        _AccionPer.cols.Empresa = Empresa;
                        _AccionPer.cols.Empleado_id = Empleado;
                        _AccionPer.cols.Numero = Numero;
                        _AccionPer.cols.Estado = _EstadoAnular;
                        _AccionPer.cols.Usuario_Modifica = Usuario;
                        if (!_AccionPer.ActualizarEstado()) throw new Exception(_AccionPer.MsgError);

                        _Empleado.cols.Empresa = Empresa;
                        _Empleado.cols.Empleado = Empleado;
                        _Empleado.cols.Usuario_Modifica = Usuario;
                        // Writes "X" into the employee's Incapacitado column through
                        // ActualizarIncapacidado, recording Usuario as the modifier.
                        _Empleado.cols.Incapacitado = "X";
                        if (!_Empleado.ActualizarIncapacidado()) throw new Exception(_Empleado.MsgError);
                    }
                    else
                    {
                        _AccionPeriodicoEncabezado.Cols.Empresa = Empresa;
                        _AccionPeriodicoEncabezado.Cols.Empleado = Empleado;
                        _AccionPeriodicoEncabezado.Cols.Numero = Numero;
                        _AccionPeriodicoEncabezado.Cols.Estado = _EstadoAnular;
                        _AccionPeriodicoEncabezado.Cols.Usuario_Modifica = Usuario;
                        // A failed header annulment or detail listing returns early after
                        // RollBack. Unlike the thrown errors further down, these messages are
                        // returned without being logged by Save_Msg.
                        if (!_AccionPeriodicoEncabezado.Anular())
                        {

                            _Transaccion.RollBack();
                            return _return = _AccionPeriodicoEncabezado.MsgError;
                        }
                        // Selects this header's detail rows. Numero is passed as text because
                        // ParamFilter.Numero is a string, and Descripcion gets "A", the same code
                        // later given as EstadoAct.
                        ParamFilter param = new ParamFilter();
                        param.Empresa = Empresa;
                        param.Empleado = Empleado;
                        param.Numero = Numero.ToString();
                        param.Descripcion = "A";
                        if (!_AccionPeriodicoDetalle.Listar(param))
                        {
                            _Transaccion.RollBack();
                            return _return = _AccionPeriodicoDetalle.MsgError;
                        }
                        string LstIdDetalle = "";
                        // Joins the listed detail ids with commas, for example ids 12, 15 and 20
                        // give "12,15,20"; when no rows were listed the result is an empty string.
                        LstIdDetalle = string.Join(",", _AccionPeriodicoDetalle.ColsList.Select(x => x.IdDetalle.ToString()));
                        // The incapacity rows tied to those detail ids are removed for this
                        // employee before the details themselves are annulled. The id list
                        // therefore comes from the details as they were before AnularGral.
                        if (!_Incapacidad.Eliminar_PorListaIdDetalle(Empresa, Empleado, LstIdDetalle))
                        {
                            throw new Exception(_Incapacidad.MsgError);
                        }
                        _AccionPeriodicoDetalle.Cols.Empresa = Empresa;
                        _AccionPeriodicoDetalle.Cols.Empleado = Empleado;
                        _AccionPeriodicoDetalle.Cols.Numero = Numero;
                        _AccionPeriodicoDetalle.Cols.Estado = _EstadoAnular;
                        // EstadoAct is set to the same "A" code used to filter the listing, and
                        // Estado to "N", with both passed to AnularGral for this header's key.
                        _AccionPeriodicoDetalle.Cols.EstadoAct = "A";
                        _AccionPeriodicoDetalle.Cols.Usuario_Modifica = Usuario;
                        if (!_AccionPeriodicoDetalle.AnularGral()) throw new Exception(_AccionPeriodicoDetalle.MsgError);
                    }
                }
                else
                {
                    // Returns the fixed text "Conexión inválida" without performing any update.
                    _Transaccion.RollBack();
                    return _return = "Conexión inválida";
                }
                // Reached only when every step succeeded: commits, closes the shared connection
                // and returns the empty string.
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return _return;
            }
            catch (Exception ex)
            {
                // Every exception thrown above ends here, including those raised from a MsgError.
                // The transaction is rolled back, the message is saved under "Incapacidad_Anular"
                // and the same text is returned to the caller.
                _Transaccion.RollBack();
                Metodos.Save_Msg(this, ex.Message, "Incapacidad_Anular");
                return ex.Message;
            }
        }

        /// <summary>
        /// Reads one liquidation by Empresa, Empleado and Numero through ListKey. It returns the
        /// loaded record, or a record whose MsgError holds the lookup error, the invalid-connection
        /// text or the exception message. No transaction is opened for this read.
        /// </summary>
        public TRegLiquidacion Liquidacion_Consulta(string pConexion, int Empresa, int Empleado, int Numero)
        {
            TRegLiquidacion Reg = new TRegLiquidacion();
            try
            {
                // The table object is created before the connection check, so it is built on
                // _Transaccion.Conexion even when ValidarConexion then fails.
                _Liquidacion = new TLiquidacion(_Transaccion.Conexion);
                if (ValidarConexion(pConexion))
                {
                    _Liquidacion.Cols.Empresa = Empresa;
                    _Liquidacion.Cols.Empleado = Empleado;
                    _Liquidacion.Cols.Numero = Numero;
                    if (_Liquidacion.ListKey())
                    {
                        // Returns the Cols object that ListKey filled, replacing the empty record
                        // created at the start.
                        Reg = _Liquidacion.Cols;
                    }
                    else
                    {
                        Reg.MsgError = _Liquidacion.MsgError;
                    }
                }
                else { Reg = new TRegLiquidacion() { MsgError = "Conexión inválida" }; }
                _Transaccion.Conexion.Close();
                return Reg;
            }
            catch (Exception ex) { Reg = new TRegLiquidacion() { MsgError = ex.Message }; Metodos.Save_Msg(this, ex.Message, "Liquidacion_Consulta"); return Reg; }
        }
        /// <summary>
        /// Lists liquidations matching pParam, returning ColsList on success. On a failed Listar,
        /// an invalid connection or an exception, the caller gets a one-element list whose only
        /// record has MsgError set. Callers must therefore check MsgError on the first element
        /// rather than rely on the list being empty.
        /// </summary>
        public List<TRegLiquidacion> Liquidacion_Lista(string pConexion, ParamFilter pParam)
        {
            List<TRegLiquidacion> Lista = new List<TRegLiquidacion>();
            try
            {
                _Liquidacion = new TLiquidacion(_Transaccion.Conexion);
                if (ValidarConexion(pConexion))
                {
                    if (_Liquidacion.Listar(pParam))
                    {
                        Lista = _Liquidacion.ColsList;
                    }
                    else
                    {
                        Lista.Add(new TRegLiquidacion() { MsgError = _Liquidacion.MsgError });
                    }
                }
                else { Lista = new List<TRegLiquidacion>() { new TRegLiquidacion() { MsgError = "Conexión inválida" } }; }
                _Transaccion.Conexion.Close();
                return Lista;
            }
            catch (Exception ex) { Lista = new List<TRegLiquidacion>() { new TRegLiquidacion() { MsgError = ex.Message } }; Metodos.Save_Msg(this, ex.Message, "Liquidacion_Lista"); return Lista; }
        }
        /// <summary>
        /// Updates a liquidation from the caller's record inside a transaction and returns "" after
        /// commit, or Modificar's MsgError after rollback. The whole record is assigned to Cols, so
        /// every field of pLiquidacion is what Modificar receives.
        /// </summary>
        public string Liquidacion_Modificar(string pConexion, TRegLiquidacion pLiquidacion)
        {
            try
            {
                // The transaction begins before ValidarConexion in the write methods, which is why
                // their invalid-connection branch calls RollBack.
                _Transaccion.BeginTransaction();
                string _ret = "";
                if (ValidarConexion(pConexion))
                {
                    _Liquidacion = new TLiquidacion(_Transaccion.Conexion);
                    _Liquidacion.Cols = pLiquidacion;
                    if (!_Liquidacion.Modificar())
                    {
                        _Transaccion.RollBack();
                        return _ret = _Liquidacion.MsgError;
                    }
                }
                else { _Transaccion.RollBack(); return _ret = "Conexión inválida"; }
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return _ret;
            }
            catch (Exception ex) { _Transaccion.RollBack(); Metodos.Save_Msg(this, ex.Message, "Liquidacion_Modificar"); return ex.Message; }
        }
        /// <summary>
        /// Inserts a liquidation from pLiquidacion. It returns "" when Guardar succeeds, otherwise
        /// Guardar's MsgError, the invalid-connection text or the exception message.
        /// </summary>
        public string Liquidacion_Guardar(string pConexion, TRegLiquidacion pLiquidacion)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string _ret = "";
                if (ValidarConexion(pConexion))
                {
                    _Liquidacion = new TLiquidacion(_Transaccion.Conexion);
                    _Liquidacion.Cols = pLiquidacion;
                    if (!_Liquidacion.Guardar())
                    {
                        _Transaccion.RollBack();
                        _ret = _Liquidacion.MsgError;
                    }
                }
                else { _Transaccion.RollBack(); _ret = "Conexión inválida"; }
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return _ret;
            }
            catch (Exception ex) { _Transaccion.RollBack(); Metodos.Save_Msg(this, ex.Message, "Liquidacion_Guardar"); return ex.Message; }
        }
        /// <summary>
        /// Deletes the liquidation with the same three-part key used by Liquidacion_Consulta; only
        /// those three Cols fields are set before Eliminar.
        /// </summary>
        public string Liquidacion_Eliminar(string pConexion, int Empresa, int Empleado, int Numero)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string _ret = "";
                if (ValidarConexion(pConexion))
                {
                    _Liquidacion = new TLiquidacion(_Transaccion.Conexion);
                    _Liquidacion.Cols.Empresa = Empresa;
                    _Liquidacion.Cols.Empleado = Empleado;
                    _Liquidacion.Cols.Numero = Numero;
                    if (!_Liquidacion.Eliminar())
                    {
                        _Transaccion.RollBack();
                        _ret = _Liquidacion.MsgError;
                    }
                }
                else { _Transaccion.RollBack(); _ret = "Conexión inválida"; }
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return _ret;
            }
            catch (Exception ex) { _Transaccion.RollBack(); Metodos.Save_Msg(this, ex.Message, "Liquidacion_Eliminar "); return ex.Message; }
        }

        /// <summary>
        /// Loads one permission by its Empresa, Empleado and Numero key and returns the Cols that
        /// ListKey filled. The invalid-connection and exception paths return a new record carrying
        /// MsgError.
        /// </summary>
        public TRegPermisos Permisos_Consulta(string pConexion, int Empresa, int Empleado, int Numero)
        {
            TRegPermisos Reg = new TRegPermisos();
            try
            {
                _Permisos = new TPermisos(_Transaccion.Conexion);
                if (ValidarConexion(pConexion))
                {
                    _Permisos.Cols.Empresa = Empresa;
                    _Permisos.Cols.Empleado = Empleado;
                    _Permisos.Cols.Numero = Numero;
                    if (_Permisos.ListKey())
                    {
                        Reg = _Permisos.Cols;
                    }
                }
                else { Reg = new TRegPermisos() { MsgError = "Conexión inválida" }; }
                _Transaccion.Conexion.Close();
                return Reg;
            }
            catch (Exception ex) { Reg = new TRegPermisos() { MsgError = ex.Message }; Metodos.Save_Msg(this, ex.Message, "Permisos_Consulta"); return Reg; }
        }
        /// <summary>
        /// Lists permissions matching pParam with the same convention as Liquidacion_Lista:
        /// ColsList on success, or a single record carrying MsgError on any failure.
        /// </summary>
        public List<TRegPermisos> Permisos_Lista(string pConexion, ParamFilter pParam)
        {
            List<TRegPermisos> Lista = new List<TRegPermisos>();
            try
            {
                _Permisos = new TPermisos(_Transaccion.Conexion);
                if (ValidarConexion(pConexion))
                {
                    if (_Permisos.Listar(pParam))
                    {
                        Lista = _Permisos.ColsList;
                    }
                    else
                    {
                        Lista.Add(new TRegPermisos() { MsgError = _Permisos.MsgError });
                    }
                }
                else { Lista = new List<TRegPermisos>() { new TRegPermisos() { MsgError = "Conexión inválida" } }; }
                _Transaccion.Conexion.Close();
                return Lista;
            }
            catch (Exception ex) { Lista = new List<TRegPermisos>() { new TRegPermisos() { MsgError = ex.Message } }; Metodos.Save_Msg(this, ex.Message, "Incapacidad_Lista"); return Lista; }
        }
        /// <summary>
        /// Runs ConsultarDetallePermisosEmpleado with pParam and returns the ColsList it fills; any
        /// failure comes back as a single record with MsgError.
        /// </summary>
        public List<TRegPermisos> Permisos_ConsultarDetallePermisosEmpleado(string pConexion, ParamFilter pParam)
        {
            List<TRegPermisos> Lista = new List<TRegPermisos>();
            try
            {
                _Permisos = new TPermisos(_Transaccion.Conexion);
                if (ValidarConexion(pConexion))
                {
                    if (_Permisos.ConsultarDetallePermisosEmpleado(pParam))
                    {
                        Lista = _Permisos.ColsList;
                    }
                    else
                    {
                        Lista.Add(new TRegPermisos() { MsgError = _Permisos.MsgError });
                    }
                }
                else { Lista = new List<TRegPermisos>() { new TRegPermisos() { MsgError = "Conexión inválida" } }; }
                _Transaccion.Conexion.Close();
                return Lista;
            }
            catch (Exception ex) { Lista = new List<TRegPermisos>() { new TRegPermisos() { MsgError = ex.Message } }; Metodos.Save_Msg(this, ex.Message, "Permisos_ConsultarDetallePermisosEmpleado"); return Lista; }
        }
        /// <summary>
        /// Same shape as Permisos_ConsultarDetallePermisosEmpleado but calls
        /// ConsultarDetallePermisosEncabezado, so the rows are whatever that query loads into
        /// ColsList.
        /// </summary>
        public List<TRegPermisos> Permisos_ConsultarDetallePermisosEncabezado(string pConexion, ParamFilter pParam)
        {
            List<TRegPermisos> Lista = new List<TRegPermisos>();
            try
            {
                _Permisos = new TPermisos(_Transaccion.Conexion);
                if (ValidarConexion(pConexion))
                {
                    if (_Permisos.ConsultarDetallePermisosEncabezado(pParam))
                    {
                        Lista = _Permisos.ColsList;
                    }
                    else
                    {
                        Lista.Add(new TRegPermisos() { MsgError = _Permisos.MsgError });
                    }
                }
                else { Lista = new List<TRegPermisos>() { new TRegPermisos() { MsgError = "Conexión inválida" } }; }
                _Transaccion.Conexion.Close();
                return Lista;
            }
            catch (Exception ex) { Lista = new List<TRegPermisos>() { new TRegPermisos() { MsgError = ex.Message } }; Metodos.Save_Msg(this, ex.Message, "Permisos_ConsultarDetallePermisosEncabezado"); return Lista; }
        }
        /// <summary>
        /// Replaces Cols with the caller's permission record and calls Modificar inside a
        /// transaction. It returns "" on commit, or the error text after rollback.
        /// </summary>
        public string Permisos_Modificar(string pConexion, TRegPermisos pPermisos)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string _ret = "";
                if (ValidarConexion(pConexion))
                {
                    _Permisos = new TPermisos(_Transaccion.Conexion);
                    _Permisos.Cols = pPermisos;
                    if (!_Permisos.Modificar())
                    {
                        _Transaccion.RollBack();
                        return _ret = _Permisos.MsgError;
                    }
                }
                else { _Transaccion.RollBack(); return _ret = "Conexión inválida"; }
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return _ret;
            }
            catch (Exception ex) { _Transaccion.RollBack(); Metodos.Save_Msg(this, ex.Message, "Permisos_Modificar"); return ex.Message; }
        }
        /// <summary>
        /// Passes the full caller record as Cols to ActualizarEstado, so whatever key and state
        /// values pPermisos carries are what that call receives. Permisos_Anular fills Empresa,
        /// Empleado, Numero, Estado and Usuario_Modifica before making the same call.
        /// </summary>
        public string Permisos_ActualizarEstado(string pConexion, TRegPermisos pPermisos)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string _ret = "";
                if (ValidarConexion(pConexion))
                {
                    _Permisos = new TPermisos(_Transaccion.Conexion);
                    _Permisos.Cols = pPermisos;
                    if (!_Permisos.ActualizarEstado())
                    {
                        _Transaccion.RollBack();
                        return _ret = _Permisos.MsgError;
                    }
                }
                else { _Transaccion.RollBack(); return _ret = "Conexión inválida"; }
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return _ret;
            }
            catch (Exception ex) { _Transaccion.RollBack(); Metodos.Save_Msg(this, ex.Message, "Permisos_ActualizarEstado"); return ex.Message; }
        }
        /// <summary>
        /// Inserts a permission from pPermisos. It returns "" when Guardar succeeds, otherwise its
        /// MsgError, the invalid-connection text or the exception message.
        /// </summary>
        public string Permisos_Guardar(string pConexion, TRegPermisos pPermisos)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string _ret = "";
                if (ValidarConexion(pConexion))
                {
                    _Permisos = new TPermisos(_Transaccion.Conexion);
                    _Permisos.Cols = pPermisos;
                    if (!_Permisos.Guardar())
                    {
                        _Transaccion.RollBack();
                        _ret = _Permisos.MsgError;
                    }
                }
                else { _Transaccion.RollBack(); _ret = "Conexión inválida"; }
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return _ret;
            }
            catch (Exception ex) { _Transaccion.RollBack(); Metodos.Save_Msg(this, ex.Message, "Permisos_Guardar"); return ex.Message; }
        }
        /// <summary>
        /// Deletes the permission keyed by Empresa, Empleado and Numero; only those three Cols
        /// fields are set before Eliminar.
        /// </summary>
        public string Permisos_Eliminar(string pConexion, int Empresa, int Empleado, int Numero)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string _ret = "";
                if (ValidarConexion(pConexion))
                {
                    _Permisos = new TPermisos(_Transaccion.Conexion);
                    _Permisos.Cols.Empresa = Empresa;
                    _Permisos.Cols.Empleado = Empleado;
                    _Permisos.Cols.Numero = Numero;
                    if (!_Permisos.Eliminar())
                    {
                        _Transaccion.RollBack();
                        _ret = _Permisos.MsgError;
                    }
                }
                else { _Transaccion.RollBack(); _ret = "Conexión inválida"; }
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return _ret;
            }
            catch (Exception ex) { _Transaccion.RollBack(); Metodos.Save_Msg(this, ex.Message, "Permisos_Eliminar "); return ex.Message; }
        }
        /// <summary>
        /// Annuls a permission with the same two paths as Incapacidad_Anular. With Version "V" it
        /// writes state "N" on the permission row and on the matching personnel action, and leaves
        /// the employee record alone. Otherwise it annuls the periodic-action header, deletes the
        /// permission rows linked to the header's listed detail ids and annuls those details.
        /// </summary>
        public string Permisos_Anular(string pConexion, int Empresa, int Empleado, int Numero, string Version, string Usuario)
        {
            string _return = "";
            string _EstadoAnular = "N";
            try
            {
                if (ValidarConexion(pConexion))
                {
                    _Transaccion.BeginTransaction();
                    _Permisos = new TPermisos(_Transaccion.Conexion);
                    _AccionPeriodicoEncabezado = new TAccionPeriodicoEncabezado(_Transaccion.Conexion);
                    _AccionPeriodicoDetalle = new TAccionPeriodicoDetalle(_Transaccion.Conexion);
                    _AccionPer = new TAccionPersonal(_Transaccion.Conexion);
                    _Empleado = new TEmpleado(_Transaccion.Conexion);
                    if (Version == "V")
                    {
                        _Permisos.Cols.Empresa = Empresa;
                        _Permisos.Cols.Empleado = Empleado;
                        _Permisos.Cols.Numero = Numero;
                        _Permisos.Cols.Estado = _EstadoAnular;
                        _Permisos.Cols.Usuario_Modifica = Usuario;
                        if (!_Permisos.ActualizarEstado()) throw new Exception(_Permisos.MsgError);

                        _AccionPer.cols.Empresa = Empresa;
                        _AccionPer.cols.Empleado_id = Empleado;
                        _AccionPer.cols.Numero = Numero;
                        _AccionPer.cols.Estado = _EstadoAnular;
                        _AccionPer.cols.Usuario_Modifica = Usuario;
                        if (!_AccionPer.ActualizarEstado()) throw new Exception(_AccionPer.MsgError);
                    }
                    else
                    {
                        _AccionPeriodicoEncabezado.Cols.Empresa = Empresa;
                        _AccionPeriodicoEncabezado.Cols.Empleado = Empleado;
                        _AccionPeriodicoEncabezado.Cols.Numero = Numero;
                        _AccionPeriodicoEncabezado.Cols.Estado = _EstadoAnular;
                        _AccionPeriodicoEncabezado.Cols.Usuario_Modifica = Usuario;
                        // A failure here returns after RollBack without logging, while later
                        // failures throw and reach the catch block.
                        if (!_AccionPeriodicoEncabezado.Anular())
                        {
                            _Transaccion.RollBack();
                            return _return = _AccionPeriodicoEncabezado.MsgError;
                        }

                        // Same filter as in Incapacidad_Anular: this header's detail rows with
                        // Descripcion "A".
                        ParamFilter param = new ParamFilter();
                        param.Empresa = Empresa;
                        param.Empleado = Empleado;
                        param.Numero = Numero.ToString();
                        param.Descripcion = "A";
                        if (!_AccionPeriodicoDetalle.Listar(param))
                        {
                            _Transaccion.RollBack();
                            return _return = _AccionPeriodicoDetalle.MsgError;
                        }
                        string LstIdDetalle = "";
                        // For example, listed ids 7 and 9 give "7,9", the list handed to
                        // Eliminar_PorListaIdDetalle for this employee.
                        LstIdDetalle = string.Join(",", _AccionPeriodicoDetalle.ColsList.Select(x => x.IdDetalle.ToString()));
                        if (!_Permisos.Eliminar_PorListaIdDetalle(Empresa, Empleado, LstIdDetalle))
                        {
                            // Thrown, so the catch block rolls back the header annulment made
                            // above.
                            throw new Exception(_Permisos.MsgError);
                        }
                        _AccionPeriodicoDetalle.Cols.Empresa = Empresa;
                        _AccionPeriodicoDetalle.Cols.Empleado = Empleado;
                        _AccionPeriodicoDetalle.Cols.Numero = Numero;
                        _AccionPeriodicoDetalle.Cols.Estado = _EstadoAnular;
                        _AccionPeriodicoDetalle.Cols.EstadoAct = "A";
                        _AccionPeriodicoDetalle.Cols.Usuario_Modifica = Usuario;
                        if (!_AccionPeriodicoDetalle.AnularGral()) throw new Exception(_AccionPeriodicoDetalle.MsgError);
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return _return = "Conexión inválida";
                }
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return _return;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                Metodos.Save_Msg(this, ex.Message, "Permisos_Anular");
                return ex.Message;
            }
        }
        /// <summary>
        /// Annuls a surcharge by writing state "N" and Usuario on the personnel action keyed by
        /// Empresa, Empleado_id and Numero. No other table is changed, and the method returns "" on
        /// success or the error text.
        /// </summary>
        public string Recargos_Anular(string pConexion, int Empresa, int Empleado, int Numero, string Usuario)
        {
            try
            {
                string _ret = "";
                string _EstadoAnular = "N";
                if (ValidarConexion(pConexion))
                {
                    _Transaccion.BeginTransaction();
                    _AccionPer = new TAccionPersonal(_Transaccion.Conexion);
                    _AccionPer.cols.Empresa = Empresa;
                    _AccionPer.cols.Empleado_id = Empleado;
                    _AccionPer.cols.Numero = Numero;
                    _AccionPer.cols.Estado = _EstadoAnular;
                    _AccionPer.cols.Usuario_Modifica = Usuario;
                    // Throwing sends a failed update to the catch block, which rolls back and logs
                    // under "Recargos_Anular".
                    if (!_AccionPer.ActualizarEstado()) throw new Exception(_AccionPer.MsgError);
                }
                else
                {
                    _Transaccion.RollBack();
                    return _ret = "Conexión inválida";
                }
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return _ret;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                Metodos.Save_Msg(this, ex.Message, "Recargos_Anular");
                return ex.Message;
            }
        }

        /// <summary>
        /// Creates or updates a periodic-action header for an employee permission in one
        /// transaction. When ModificarFecha is true, it also replaces the header's detail rows with
        /// listaDetalle. Encabezado.Numero equal to 0 selects the insert path; any other value
        /// loads the stored header by key and updates it. The method returns "", the exception
        /// message after rollback, or "Conexión inválida" with no transaction started.
        /// </summary>
        public string AccionPeriodicoEncabezado_AplicarPermiso(string pConexion, bool ModificarFecha, TRegAccionPeriodicoEncabezado Encabezado, 
            List<TRegAccionPeriodicoDetalle> listaDetalle)
        {
            string _ret = "";
            if (ValidarConexion(pConexion))
            {
                try
                {
                    TEmpleado _TEmpleado = new TEmpleado(_Transaccion.Conexion);
                    TAccionPeriodicoEncabezado _TAccionPeriodicoEncabezado = new TAccionPeriodicoEncabezado(_Transaccion.Conexion);
                    TAccionPeriodicoDetalle _AccionPeriodicoDetalle = new TAccionPeriodicoDetalle(_Transaccion.Conexion);
                    TDetalleAccion _DetalleAccion = new TDetalleAccion(_Transaccion.Conexion);

                    // The table objects above are built before the transaction begins; the
                    // employee lookup and all writes that follow happen inside it.
                    _Transaccion.BeginTransaction();
                    _TEmpleado.cols.Empresa = Encabezado.Empresa;
                    _TEmpleado.cols.Empleado = Encabezado.Empleado;
                    // The employee is read here only to supply NombreCompleto for a new header's
                    // Comentario.
                    _TEmpleado.ListKey();
                    if (Encabezado.Numero == 0)
                    {
                        // A new header uses the caller's whole record. Comentario becomes "Permiso
                        // del Empleado " followed by the employee's NombreCompleto, and Fecha is
                        // set to the current local time.
                        _TAccionPeriodicoEncabezado.Cols = Encabezado;
                        _TAccionPeriodicoEncabezado.Cols.Comentario = "Permiso del Empleado " + _TEmpleado.cols.NombreCompleto;
                        _TAccionPeriodicoEncabezado.Cols.Fecha = DateTime.Now;
                        if (!_TAccionPeriodicoEncabezado.Guardar()) throw new Exception(_TAccionPeriodicoEncabezado.MsgError);
                    }
                    else
                    {
                        _TAccionPeriodicoEncabezado.Cols.Empresa = Encabezado.Empresa;
                        _TAccionPeriodicoEncabezado.Cols.Empleado = Encabezado.Empleado;
                        _TAccionPeriodicoEncabezado.Cols.Numero = Encabezado.Numero;
                        // Loads the stored header first, so fields not copied below keep their
                        // saved values when Modificar writes the record.
                        _TAccionPeriodicoEncabezado.ListKey();
                        if (ModificarFecha)
                        {
                            _TAccionPeriodicoEncabezado.Cols.Desde = Encabezado.Desde;
                            _TAccionPeriodicoEncabezado.Cols.Hasta = Encabezado.Hasta;
                            _TAccionPeriodicoEncabezado.Cols.Info_Desde = Encabezado.Info_Desde;
                            _TAccionPeriodicoEncabezado.Cols.Info_Hasta = Encabezado.Info_Hasta;
                            _TAccionPeriodicoEncabezado.Cols.DiasAAplicar = Encabezado.DiasAAplicar;
                            // DiasSaldo is also taken from DiasAAplicar, so after a date change
                            // the balance starts equal to the days to apply; for example,
                            // DiasAAplicar 3 gives DiasSaldo 3.
                            _TAccionPeriodicoEncabezado.Cols.DiasSaldo = Encabezado.DiasAAplicar;
                            _TAccionPeriodicoEncabezado.Cols.Tipo = Encabezado.Tipo;
                        }
                        // Motivo and Usuario_Modifica are copied on every update, whether or not
                        // ModificarFecha is set.
                        _TAccionPeriodicoEncabezado.Cols.Motivo = Encabezado.Motivo;
                        _TAccionPeriodicoEncabezado.Cols.Usuario_Modifica = Encabezado.Usuario_Modifica;
                        if (!_TAccionPeriodicoEncabezado.Modificar()) throw new Exception(_TAccionPeriodicoEncabezado.MsgError);
                    }

                    // Details are rebuilt only when ModificarFecha is true. When it is false, the
                    // stored detail rows stay as they are and listaDetalle is not read.
                    if (ModificarFecha)
                    {
                        // Deletes this header's existing details first, with a final argument of
                        // 0. The loop below then inserts the full new set instead of adding to old
                        // rows.
                        if (!_AccionPeriodicoDetalle.Eliminar(_TAccionPeriodicoEncabezado.Cols.Empresa, _TAccionPeriodicoEncabezado.Cols.Empleado, _TAccionPeriodicoEncabezado.Cols.Numero, 0)) throw new Exception(_AccionPeriodicoDetalle.MsgError);
                        foreach (var item in listaDetalle)
                        {
                            // Each item takes Empresa, Empleado, Numero and Usuario_Modifica from
                            // the header object, so the detail rows follow the header even if the
                            // caller left those fields unset. IdDetalle is reset to 0 before each
                            // Guardar.
                            _AccionPeriodicoDetalle.Cols = item;
                            _AccionPeriodicoDetalle.Cols.Empresa = _TAccionPeriodicoEncabezado.Cols.Empresa;
                            _AccionPeriodicoDetalle.Cols.Empleado = _TAccionPeriodicoEncabezado.Cols.Empleado;
                            _AccionPeriodicoDetalle.Cols.Numero = _TAccionPeriodicoEncabezado.Cols.Numero;
                            _AccionPeriodicoDetalle.Cols.IdDetalle = 0;
                            _AccionPeriodicoDetalle.Cols.Usuario_Modifica = _TAccionPeriodicoEncabezado.Cols.Usuario_Modifica;
                            // A failed insert throws. The catch block then rolls back the
                            // deletion, the header change and any rows already inserted, all
                            // together.
                            if (!_AccionPeriodicoDetalle.Guardar()) throw new Exception(_AccionPeriodicoDetalle.MsgError);
                        }
                    }
                    _Transaccion.Commit();
                    _Transaccion.Conexion.Close();
                }
                catch (Exception ex)
                {
                    // This catch covers only the work after the connection check; the exception
                    // message is both returned and logged.
                    _Transaccion.RollBack();
                    _ret = ex.Message;
                    Metodos.Save_Msg(this, ex.Message, "AccionPeriodicoEncabezado_AplicarPermiso");
                }
            }
            else
            {
                _ret = "Conexión inválida";
            }
            return _ret;
        }

        /// <summary>
        /// Loads an employee's pre-liquidation by Empresa and Empleado only, with no Numero in the
        /// key. It returns the filled record, or one whose MsgError holds the lookup, connection or
        /// exception error.
        /// </summary>
        public TRegPreLiquidacion PreLiquidacion_Consulta(string pConexion, int Empresa, int Empleado)
        {
            TRegPreLiquidacion Reg = new TRegPreLiquidacion();
            try
            {
                _PreLiquidacion = new TPreLiquidacion(_Transaccion.Conexion);
                if (ValidarConexion(pConexion))
                {
                    _PreLiquidacion.Cols.Empresa = Empresa;
                    _PreLiquidacion.Cols.Empleado = Empleado;
                    if (_PreLiquidacion.ListKey())
                    {
                        Reg = _PreLiquidacion.Cols;
                    }
                    else
                    {
                        Reg.MsgError = _PreLiquidacion.MsgError;
                    }
                }
                else { Reg = new TRegPreLiquidacion() { MsgError = "Conexión inválida" }; }
                // On the normal path the connection is closed whether or not ListKey found the
                // record.
                _Transaccion.Conexion.Close();
                return Reg;
            }
            catch (Exception ex) { Reg = new TRegPreLiquidacion() { MsgError = ex.Message }; Metodos.Save_Msg(this, ex.Message, "PreLiquidacion_Consulta"); return Reg; }
        }
    }
}
