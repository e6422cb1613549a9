/*
 * Runs business operations over two groups of data. The first is suspension records with their
 * periodic-action header and detail rows. The second is the lookup tables for informative action
 * types, receivable types, document types and incapacity types. Every method checks the caller's
 * connection name with ValidarConexion and works through table objects built on the shared
 * _Transaccion connection, filling their Cols record before calling a single data operation. Write
 * methods run inside a transaction and return a string that is empty on success and holds an error
 * message otherwise. Read methods put the failure in the MsgError of the returned record.
 * Exceptions raised inside each try block are logged through Metodos.Save_Msg with the method name
 * and converted into the same kind of result, so callers inspect the returned text or MsgError
 * instead of catching. Table fields such as _Suspension and _TipoCxC are replaced on every call,
 * so they only reflect the latest operation.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using WELVAVEX.AccesoDatos;
using WELVAVEX.AccesoTablas;
using WELVAVEX.Generales;
using WELVAVEX.Planillas;
using WELVAVEX.Mensajes;
using WELVAVEX.RH;
using static WELVAVEX.Generales.Enumeraciones;
namespace WELVAVEX.ControlBusiness
{
    /// <summary>
    /// Control de tablas desde la 7LM0 a la 7G00
    /// </summary>
    public partial class TRH: TControlBusiness
    {
        #region Accion periodico

            #region Suspension
                /// <summary>
                /// The transaction is opened before the connection is checked, and every exit other
                /// than success calls RollBack. Returns an empty string when the state change
                /// committed. Otherwise it returns TSuspension's MsgError, which is not logged, or
                /// an exception message, which is logged first.
                /// </summary>
                public string Suspension_ModificarEstado(string pConexion, TRegSuspension pSuspension)
                {
                    try
                    {
                        _Transaccion.BeginTransaction();
                        string vMsgError = "";
                        if (ValidarConexion(pConexion))
                        {
                            // The caller's record becomes Cols unchanged; nothing is filled in or
                            // defaulted here, so the fields the caller set are all ModificarEstado
                            // has to work with.
                            _Suspension = new TSuspension(_Transaccion.Conexion) { Cols = pSuspension };
                            if (!_Suspension.ModificarEstado())
                            {
                                _Transaccion.RollBack();
                                return vMsgError = _Suspension.MsgError;
                            }
                        }
                        else
                        {
                            _Transaccion.RollBack();
                            return vMsgError = "Conexión inválida";
                        }
                        // Commit is reached only when the connection was valid and ModificarEstado
                        // reported success, and Close runs only on this path.
                        _Transaccion.Commit();
                        _Transaccion.Conexion.Close();
                        return vMsgError;
                    }
                    catch (Exception m)
                    {
                        _Transaccion.RollBack();
                        Metodos.Save_Msg(this, m.Message, "Suspension_ModificarEstado");
                        return m.Message;
                    }
                }
                /// <summary>
                /// Inserts a suspension with the same transaction and result rules as
                /// Suspension_ModificarEstado; an empty return means the insert committed.
                /// </summary>
                public string Suspension_Guardar(string pConexion, TRegSuspension pSuspension)
                {
                    try
                    {
                        _Transaccion.BeginTransaction();
                        string vMsgError = "";
                        if (ValidarConexion(pConexion))
                        {
                            _Suspension = new TSuspension(_Transaccion.Conexion) { Cols = pSuspension };
                            // A false result from Guardar is reported through MsgError rather than
                            // an exception, so this path rolls back but does not call Save_Msg.
                            if (!_Suspension.Guardar())
                            {
                                _Transaccion.RollBack();
                                return vMsgError = _Suspension.MsgError;
                            }
                        }
                        else
                        {
                            _Transaccion.RollBack();
                            return vMsgError = "Conexión inválida";
                        }
                        _Transaccion.Commit();
                        _Transaccion.Conexion.Close();
                        return vMsgError;
                    }
                    catch (Exception m)
                    {
                        _Transaccion.RollBack();
                        Metodos.Save_Msg(this, m.Message, "Suspension_Guardar");
                        return m.Message;
                    }
                }
                /// <summary>
                /// Deletes one suspension addressed by the three-part key Empresa, Empleado and
                /// Numero.
                /// </summary>
                public string Suspension_Eliminar(string pConexion, int Empresa, int Empleado, int Numero)
                {
                    try
                    {
                        _Transaccion.BeginTransaction();
                        string vMsgError = "";
                        if (ValidarConexion(pConexion))
                        {
                            // The table object starts from a fresh Cols, so these three key fields
                            // are the only values set before Eliminar.
                            _Suspension = new TSuspension(_Transaccion.Conexion);
                            _Suspension.Cols.Empresa = Empresa;
                            _Suspension.Cols.Empleado = Empleado;
                            _Suspension.Cols.Numero = Numero;
                            if (!_Suspension.Eliminar())
                            {
                                _Transaccion.RollBack();
                                return vMsgError = _Suspension.MsgError;
                            }
                        }
                        else
                        {
                            _Transaccion.RollBack();
                            return vMsgError = "Conexión inválida";
                        }
                        _Transaccion.Commit();
                        _Transaccion.Conexion.Close();
                        return vMsgError;
                    }
                    catch (Exception m)
                    {
                        _Transaccion.RollBack();
                        Metodos.Save_Msg(this, m.Message, "Suspension_Eliminar ");
                        return m.Message;
                    }
                }
                /// <summary>
                /// Annuls a suspension by writing state "N", following one of two paths chosen by
                /// Version. With Version "V" it updates the suspension and the matching personal
                /// action. With any other value, null included, it annuls the periodic-action
                /// header, deletes the suspensions tied to the header's details and annuls those
                /// details. Failures that throw are rolled back and logged in the catch block; the
                /// header and detail-list failures roll back and return their message without
                /// logging.
                /// </summary>
                public string Suspension_Anular(string pConexion,int Empresa,int Empleado,int Numero,string Version,string Usuario)
                {
                    try
                    {
                        string vMsgError = "";
                        // vEstado is the single state value written to every row annulled on
                        // either path.
                        string vEstado = "N";
                    if (ValidarConexion(pConexion))
                        {
                            _Transaccion.BeginTransaction();
                            // All table objects here are built on _Transaccion.Conexion, the same
                            // connection the transaction was begun on just above.
                            _Suspension = new TSuspension(_Transaccion.Conexion);
                            _AccionPeriodicoEncabezado = new TAccionPeriodicoEncabezado(_Transaccion.Conexion);
                            _AccionPeriodicoDetalle = new TAccionPeriodicoDetalle(_Transaccion.Conexion);

                            _AccionPer = new TAccionPersonal(_Transaccion.Conexion);
                            _Empleado = new TEmpleado(_Transaccion.Conexion);
                    // Exact, case-sensitive comparison: "v" or " V" both take the periodic-action
                    // path below.
                    if (Version == "V")
                            {
                                _Suspension.Cols.Empresa = Empresa;
                                _Suspension.Cols.Empleado = Empleado;
                                _Suspension.Cols.Numero = Numero;
                                _Suspension.Cols.Estado = vEstado;
                                _Suspension.Cols.Usuario_Modifica = Usuario;
                                // Only the key, the new state and the modifying user are set; a
                                // false result becomes an exception so the catch block rolls back
                                // and logs it.
                                if (!_Suspension.ModificarEstado())
                                {
                                    throw new Exception(_Suspension.MsgError);
                                }
                                // The personal action uses the same Empresa, Empleado and Numero
                                // values as the suspension, with Empleado going into the
                                // Empleado_id column.
                                _AccionPer.cols.Empresa = Empresa;
                                _AccionPer.cols.Empleado_id = Empleado;
                                _AccionPer.cols.Numero = Numero;
                                _AccionPer.cols.Estado = vEstado;
                                _AccionPer.cols.Usuario_Modifica = Usuario;
                                if (!_AccionPer.ActualizarEstado())
                                {
                                    throw new Exception(_AccionPer.MsgError);
                                }
                            }
                            else
                            {
                                // The header is annulled first; if Anular fails, none of the
                                // detail work on this path runs.
                                _AccionPeriodicoEncabezado.Cols.Empresa = Empresa;
                                _AccionPeriodicoEncabezado.Cols.Empleado = Empleado;
                                _AccionPeriodicoEncabezado.Cols.Numero = Numero;
                                _AccionPeriodicoEncabezado.Cols.Estado = vEstado;
                                _AccionPeriodicoEncabezado.Cols.Usuario_Modifica = Usuario;
                                if (!_AccionPeriodicoEncabezado.Anular())
                    {
                                    _Transaccion.RollBack();
                                    return vMsgError = _AccionPeriodicoEncabezado.MsgError;
                                }
                                // The detail query uses the same key, with Numero passed as text
                                // and Descripcion set to "A"; the rows it loads into ColsList
                                // supply the detail ids used below.
                                ParamFilter vParam = new ParamFilter();
                                vParam.Empresa = Empresa;
                                vParam.Empleado = Empleado;
                                vParam.Numero = Numero.ToString();
                                vParam.Descripcion = "A";
                                // If the listing fails after the header was annulled, the rollback
                                // undoes that annulment as well.
                                if (!_AccionPeriodicoDetalle.Listar(vParam))
                                {
                                    _Transaccion.RollBack();
                                    return vMsgError = _AccionPeriodicoDetalle.MsgError;
                                }
                                string vListaId = "";
                                // Builds a comma-separated id list: details with IdDetalle 4, 7
                                // and 9 give "4,7,9". With no details the list is an empty string,
                                // which is passed on unchanged.
                                vListaId = string.Join(",", _AccionPeriodicoDetalle.ColsList.Select(x => x.IdDetalle.ToString()));
                                // Suspensions linked to these detail ids are deleted under the
                                // same Empresa and Empleado before the details themselves are
                                // annulled.
                                if (!_Suspension.Eliminar_PorListaIdDetalle(Empresa, Empleado, vListaId))
                                {
                                    throw new Exception(_Suspension.MsgError);
                                }
                                // AnularGral receives the new state in Estado and "A" in
                                // EstadoAct, the same "A" used to filter the detail listing above.
                                _AccionPeriodicoDetalle.Cols.Empresa = Empresa;
                                _AccionPeriodicoDetalle.Cols.Empleado = Empleado;
                                _AccionPeriodicoDetalle.Cols.Numero = Numero;
                                _AccionPeriodicoDetalle.Cols.Estado = vEstado;
                                _AccionPeriodicoDetalle.Cols.EstadoAct = "A";
                                _AccionPeriodicoDetalle.Cols.Usuario_Modifica = Usuario;
                                if (!_AccionPeriodicoDetalle.AnularGral())
                                {
                                    throw new Exception(_AccionPeriodicoDetalle.MsgError);
                                }
                            }
                        }
                        else
                        {
                            _Transaccion.RollBack();
                            return vMsgError = "Conexión inválida";
                        }
                        // Reached only when the chosen path finished without returning or
                        // throwing; this single commit covers every update made on either path.
                        _Transaccion.Commit();
                        _Transaccion.Conexion.Close();
                        return vMsgError;
                    }
                    catch (Exception m)
                    {
                        _Transaccion.RollBack();
                        Metodos.Save_Msg(this, m.Message, "Suspension_Anular");
                        return m.Message;
                    }
                }
                /// <summary>
                /// Creates or updates the periodic-action header for a suspension and, when
                /// ModificarFecha is true, replaces all of its detail rows with listaDetalle, all
                /// in one transaction. A header Numero of 0 means a new header; any other value
                /// loads and updates the stored one. The connection check happens outside the try
                /// block, and an invalid connection returns its message without touching the
                /// transaction.
                /// </summary>
                public string AccionPeriodicoEncabezado_AplicarSuspension(string pConexion, bool ModificarFecha, TRegAccionPeriodicoEncabezado Encabezado, List<TRegAccionPeriodicoDetalle> listaDetalle)
                {
                    string vMsgError = "";
                    if (ValidarConexion(pConexion))
                    {
                        try
                        {
                            TEmpleado _TEmpleado = new TEmpleado(_Transaccion.Conexion);
                            TAccionPeriodicoEncabezado _TAccionPeriodicoEncabezado = new TAccionPeriodicoEncabezado(_Transaccion.Conexion);
                            TAccionPeriodicoDetalle _TAccionPeriodicoDetalle = new TAccionPeriodicoDetalle(_Transaccion.Conexion);

                            _Transaccion.BeginTransaction();
                            // The employee is loaded only to obtain NombreCompleto for a new
                            // header's comment.
                            _TEmpleado.cols.Empresa = Encabezado.Empresa;
                            _TEmpleado.cols.Empleado = Encabezado.Empleado;
                            _TEmpleado.ListKey();
                            // Numero 0 marks a header that does not exist yet; any other number is
                            // treated as an existing header to update.
                            if (Encabezado.Numero == 0)
                            {
                                // The caller's header becomes Cols, then its comment and date are
                                // overwritten: for NombreCompleto "N" the comment becomes
                                // "Suspensión del Empleado N", and Fecha is the current local
                                // time.
                                _TAccionPeriodicoEncabezado.Cols = Encabezado;
                                _TAccionPeriodicoEncabezado.Cols.Comentario = "Suspensión del Empleado " + _TEmpleado.cols.NombreCompleto;
                                _TAccionPeriodicoEncabezado.Cols.Fecha = DateTime.Now;
                                if (!_TAccionPeriodicoEncabezado.Guardar())
                                {
                                    throw new Exception(_TAccionPeriodicoEncabezado.MsgError);
                                }
                            }
                            else
                            {
                                // For an existing header only the key is set, then ListKey loads
                                // the stored row, so fields not copied below keep their stored
                                // values.
                                _TAccionPeriodicoEncabezado.Cols.Empresa = Encabezado.Empresa;
                                _TAccionPeriodicoEncabezado.Cols.Empleado = Encabezado.Empleado;
                                _TAccionPeriodicoEncabezado.Cols.Numero = Encabezado.Numero;
                                _TAccionPeriodicoEncabezado.ListKey();
                                // The date range, informative range, days and type are copied only
                                // when ModificarFecha is true; otherwise the stored values remain.
                                if (ModificarFecha)
                    {
                                    _TAccionPeriodicoEncabezado.Cols.Desde = Encabezado.Desde;
                                    _TAccionPeriodicoEncabezado.Cols.Hasta = Encabezado.Hasta;

                                    _TAccionPeriodicoEncabezado.Cols.Info_Desde = Encabezado.Info_Desde;
                                    _TAccionPeriodicoEncabezado.Cols.Info_Hasta = Encabezado.Info_Hasta;
                                    _TAccionPeriodicoEncabezado.Cols.DiasAAplicar = Encabezado.DiasAAplicar;
                                    // DiasSaldo is reset from DiasAAplicar rather than kept, e.g.
                                    // DiasAAplicar 5 gives DiasSaldo 5 whatever balance was
                                    // stored.
                                    _TAccionPeriodicoEncabezado.Cols.DiasSaldo = Encabezado.DiasAAplicar;
                                    _TAccionPeriodicoEncabezado.Cols.Tipo = Encabezado.Tipo;
                                }
                                // Motivo and the modifying user are updated on every change, with
                                // or without ModificarFecha.
                                _TAccionPeriodicoEncabezado.Cols.Motivo = Encabezado.Motivo;
                                _TAccionPeriodicoEncabezado.Cols.Usuario_Modifica = Encabezado.Usuario_Modifica;
                                if (!_TAccionPeriodicoEncabezado.Modificar())
                                {
                                    throw new Exception(_TAccionPeriodicoEncabezado.MsgError);
                                }
                            }

                            // Details are rebuilt only when dates change; with ModificarFecha
                            // false, listaDetalle is ignored and the existing details stay as they
                            // are.
                            if (ModificarFecha)
                            {
                                // Removes the header's existing details by its Empresa, Empleado
                                // and Numero, passing 0 as the last argument, before the new rows
                                // are inserted. The key is read from the header's Cols after
                                // Guardar or Modificar. An empty listaDetalle leaves the header
                                // with no details; a null one throws when enumerated, which rolls
                                // everything back.
                                if (!_TAccionPeriodicoDetalle.Eliminar(_TAccionPeriodicoEncabezado.Cols.Empresa, _TAccionPeriodicoEncabezado.Cols.Empleado, _TAccionPeriodicoEncabezado.Cols.Numero, 0))
                                {
                                    throw new Exception(_TAccionPeriodicoDetalle.MsgError);
                                }
                                foreach(TRegAccionPeriodicoDetalle _TRegAccionPeriodicoDetalle in listaDetalle)
                                {
                                    // One table object is reused for every row: Cols is replaced
                                    // by the incoming record, then the key fields are forced to
                                    // the header's values, so any key set on a detail by the
                                    // caller is ignored.
                                    _TAccionPeriodicoDetalle.Cols = _TRegAccionPeriodicoDetalle;
                                    _TAccionPeriodicoDetalle.Cols.Empresa = _TAccionPeriodicoEncabezado.Cols.Empresa;
                                    _TAccionPeriodicoDetalle.Cols.Empleado = _TAccionPeriodicoEncabezado.Cols.Empleado;
                                    _TAccionPeriodicoDetalle.Cols.Numero = _TAccionPeriodicoEncabezado.Cols.Numero;
                                    // IdDetalle is set to 0 for every row before Guardar, so no id
                                    // from the caller's list reaches the insert.
                                    _TAccionPeriodicoDetalle.Cols.IdDetalle = 0;
                                    _TAccionPeriodicoDetalle.Cols.Usuario_Modifica = _TAccionPeriodicoEncabezado.Cols.Usuario_Modifica;
                                    if (!_TAccionPeriodicoDetalle.Guardar())
                                    {
                                        throw new Exception(_TAccionPeriodicoDetalle.MsgError);
                                    }
                                }
                            }
                            // A single commit covers the header save or update, the detail
                            // deletion and every detail insert.
                            _Transaccion.Commit();
                            _Transaccion.Conexion.Close();
                        }
                        catch (Exception m)
                        {
                            // Any failure inside the try block, including a false result turned
                            // into an exception, is rolled back, logged and returned as the
                            // message.
                            _Transaccion.RollBack();
                            vMsgError = m.Message;
                            Metodos.Save_Msg(this, m.Message, "AccionPeriodicoEncabezado_AplicarSuspension");
                        }
                    }
                    else
                    {
                        vMsgError = "Conexión inválida";
                    }
                    // Empty when the header and any details were committed.
                    return vMsgError;
                }
            #endregion
        #endregion

        #region Tabla 7LZY7 - TipoAccionInformativa
        /// <summary>
        /// Reads one informative action type by id. On success it returns the table object's loaded
        /// Cols. Otherwise it returns a record whose MsgError holds the table error, the
        /// invalid-connection text or the exception message, so callers tell success from failure
        /// by MsgError.
        /// </summary>
        public TRegTipoAccionInformativa TipoAccionInformativa_Consulta(string pConexion, int pId)
        {
            TRegTipoAccionInformativa vCols = new TRegTipoAccionInformativa();
            try
            {
                _TipoAccionInformativa = new TTipoAccionInformativa(_Transaccion.Conexion);
                if (ValidarConexion(pConexion))
                {
                    _TipoAccionInformativa.Cols.id = pId;
                    if (_TipoAccionInformativa.ListKey())
                    {
                        vCols = _TipoAccionInformativa.Cols;
                    }
                    else
                    {
                        // When ListKey fails, the error goes onto the empty record created above,
                        // so every other field keeps its default.
                        vCols.MsgError = _TipoAccionInformativa.MsgError;
                    }
                }
                else
                {
                    TRegTipoAccionInformativa vReg = new TRegTipoAccionInformativa();
                    vReg.MsgError = "Conexión inválida";
                    vCols = vReg;
                }

                // No transaction is opened for this read. Close runs whether or not the connection
                // was valid, but it is skipped when an exception is caught.
                _Transaccion.Conexion.Close();
                return vCols;
            }
            catch (Exception m)
            {
                // A new record is built here rather than reusing vCols, so whatever the lookup may
                // have loaded is discarded and only MsgError is set.
                TRegTipoAccionInformativa vReg = new TRegTipoAccionInformativa();
                vReg.MsgError = m.Message;
                vCols = vReg;
                Metodos.Save_Msg(this, m.Message, "TipoAccionInformativa_Consulta ");
                return vCols;
            }
        }
        /// <summary>
        /// Lists informative action types matching pParam. A table error, an invalid connection or
        /// an exception each yield a one-element list whose record carries MsgError, so an empty
        /// list does not signal failure and callers should check the first element's MsgError.
        /// </summary>
        public List<TRegTipoAccionInformativa> TipoAccionInformativa_Lista(string pConexion, ParamFilter pParam)
        {
            List<TRegTipoAccionInformativa> vLista = new List<TRegTipoAccionInformativa>();
            try
            {
                _TipoAccionInformativa = new TTipoAccionInformativa(_Transaccion.Conexion);
                if (ValidarConexion(pConexion))
                {
                    if (_TipoAccionInformativa.Listar(pParam))
                    {
                        // The returned list is the table object's own ColsList object, assigned by
                        // reference.
                        vLista = _TipoAccionInformativa.ColsList;
                    }
                    else
                    {
                        TRegTipoAccionInformativa vReg = new TRegTipoAccionInformativa();
                        vReg.MsgError = _TipoAccionInformativa.MsgError;
                        vLista.Add(vReg);
                    }
                }
                else
                {
                    TRegTipoAccionInformativa vReg = new TRegTipoAccionInformativa();
                    vReg.MsgError = "Conexión inválida";
                    vLista = new List<TRegTipoAccionInformativa> { vReg };
                }
                _Transaccion.Conexion.Close();
                return vLista;

            }
            catch (Exception m)
            {
                TRegTipoAccionInformativa vReg = new TRegTipoAccionInformativa();
                vReg.MsgError = m.Message;
                vLista = new List<TRegTipoAccionInformativa> { vReg };

                Metodos.Save_Msg(this, m.Message, "TipoAccionInformativa_Lista");
                return vLista;
            }
        }
        /// <summary>
        /// Updates one informative action type from the caller's whole record inside a transaction.
        /// An empty return means the change committed; any other text is the table error, the
        /// invalid-connection message or an exception message.
        /// </summary>
        public string TipoAccionInformativa_Modificar(string pConexion, TRegTipoAccionInformativa pTipoAccionInformativa)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string vMsgError = "";
                if (ValidarConexion(pConexion))
                {
                    _TipoAccionInformativa = new TTipoAccionInformativa(_Transaccion.Conexion) { Cols = pTipoAccionInformativa };
                    if (!_TipoAccionInformativa.Modificar())
                    {
                        _Transaccion.RollBack();
                        return vMsgError = _TipoAccionInformativa.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return vMsgError = "Conexión inválida";
                }
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return vMsgError;

            }
            catch (Exception m)
            {
                _Transaccion.RollBack();
                Metodos.Save_Msg(this, m.Message, "TipoAccionInformativa_Modificar ");
                return m.Message;
            }
        }
        /// <summary>
        /// Inserts a new informative action type with the same transaction and result rules as
        /// TipoAccionInformativa_Modificar.
        /// </summary>
        public string TipoAccionInformativa_Guardar(string pConexion, TRegTipoAccionInformativa pTipoAccionInformativa)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string vMsgError = "";
                if (ValidarConexion(pConexion))
                {
                    _TipoAccionInformativa = new TTipoAccionInformativa(_Transaccion.Conexion) { Cols = pTipoAccionInformativa };
                    if (!_TipoAccionInformativa.Guardar())
                    {
                        _Transaccion.RollBack();
                        return vMsgError = _TipoAccionInformativa.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return vMsgError = "Conexión inválida";
                }
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return vMsgError;

            }
            catch (Exception m)
            {
                _Transaccion.RollBack();
                Metodos.Save_Msg(this, m.Message, "TipoAccionInformativa_Guardar");
                return m.Message;
            }
        }
        /// <summary>
        /// Deletes an informative action type by id, setting Usuario_Modifica alongside the id so
        /// the deleting user is on Cols when Eliminar runs.
        /// </summary>
        public string TipoAccionInformativa_Eliminar(string pConexion, int Id, string pUsuarioM)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string vMsgError = "";
                if (ValidarConexion(pConexion))
                {
                    _TipoAccionInformativa = new TTipoAccionInformativa(_Transaccion.Conexion);
                    _TipoAccionInformativa.Cols.id = Id;
                    _TipoAccionInformativa.Cols.Usuario_Modifica = pUsuarioM;
                    if (!_TipoAccionInformativa.Eliminar())
                    {
                        _Transaccion.RollBack();
                        return vMsgError = _TipoAccionInformativa.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return vMsgError = "Conexión inválida";
                }
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return vMsgError;
            }
            catch (Exception m)
            {
                _Transaccion.RollBack();
                Metodos.Save_Msg(this, m.Message, "TipoAccionInformativa_Eliminar ");
                return m.Message;
            }
        }
        #endregion
        #region Tabla 7LZZV - TipoCxC
        /// <summary>
        /// Same read pattern as TipoAccionInformativa_Consulta, but the lookup key is the id
        /// together with Empresa, and both are set before ListKey.
        /// </summary>
        public TRegTipoCxC TipoCxC_Consulta(string pConexion, int pId, int pEmpresa)
        {
            TRegTipoCxC vCols = new TRegTipoCxC();
            try
            {
                _TipoCxC = new TTipoCxC(_Transaccion.Conexion);
                if (ValidarConexion(pConexion))
                {
                    _TipoCxC.Cols.id = pId;
                    _TipoCxC.Cols.Empresa = pEmpresa;
                    if (_TipoCxC.ListKey())
                    {
                        vCols = _TipoCxC.Cols;
                    }
                    else
                    {
                        vCols.MsgError = _TipoCxC.MsgError;
                    }
                }
                else
                {
                    TRegTipoCxC vReg = new TRegTipoCxC();
                    vReg.MsgError = "Conexión inválida";
                    vCols = vReg;
                }

                _Transaccion.Conexion.Close();
                return vCols;
            }
            catch (Exception m)
            {
                TRegTipoCxC vReg = new TRegTipoCxC();
                vReg.MsgError = m.Message;
                vCols = vReg;
                Metodos.Save_Msg(this, m.Message, "TipoCxC_Consulta ");
                return vCols;
            }
        }
        /// <summary>
        /// Returns ColsList on success, or a one-element list whose MsgError holds the failure, as
        /// TipoAccionInformativa_Lista does.
        /// </summary>
        public List<TRegTipoCxC> TipoCxC_Lista(string pConexion, ParamFilter pParam)
        {
            List<TRegTipoCxC> vLista = new List<TRegTipoCxC>();
            try
            {
                _TipoCxC = new TTipoCxC(_Transaccion.Conexion);
                if (ValidarConexion(pConexion))
                {
                    if (_TipoCxC.Listar(pParam))
                    {
                        vLista = _TipoCxC.ColsList;
                    }
                    else
                    {
                        TRegTipoCxC vReg = new TRegTipoCxC();
                        vReg.MsgError = _TipoCxC.MsgError;
                        vLista.Add(vReg);
                    }
                }
                else
                {
                    TRegTipoCxC vReg = new TRegTipoCxC();
                    vReg.MsgError = "Conexión inválida";
                    vLista = new List<TRegTipoCxC> { vReg };
                }
                _Transaccion.Conexion.Close();
                return vLista;

            }
            catch (Exception m)
            {
                TRegTipoCxC vReg = new TRegTipoCxC();
                vReg.MsgError = m.Message;
                vLista = new List<TRegTipoCxC> { vReg };

                Metodos.Save_Msg(this, m.Message, "TipoCxC_Lista");
                return vLista;
            }
        }
        /// <summary>
        /// Updates a receivable type from the caller's record. Cols is the whole record, so id and
        /// Empresa are whatever the caller filled in.
        /// </summary>
        public string TipoCxC_Modificar(string pConexion, TRegTipoCxC pTipoCxC)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string vMsgError = "";
                if (ValidarConexion(pConexion))
                {
                    _TipoCxC = new TTipoCxC(_Transaccion.Conexion) { Cols = pTipoCxC };
                    if (!_TipoCxC.Modificar())
                    {
                        _Transaccion.RollBack();
                        return vMsgError = _TipoCxC.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return vMsgError = "Conexión inválida";
                }
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return vMsgError;

            }
            catch (Exception m)
            {
                _Transaccion.RollBack();
                Metodos.Save_Msg(this, m.Message, "TipoCxC_Modificar ");
                return m.Message;
            }
        }
        /// <summary>
        /// Inserts a receivable type; an empty return means the insert committed, and any other
        /// text is the failure message.
        /// </summary>
        public string TipoCxC_Guardar(string pConexion, TRegTipoCxC pTipoCxC)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string vMsgError = "";
                if (ValidarConexion(pConexion))
                {
                    _TipoCxC = new TTipoCxC(_Transaccion.Conexion) { Cols = pTipoCxC };
                    if (!_TipoCxC.Guardar())
                    {
                        _Transaccion.RollBack();
                        return vMsgError = _TipoCxC.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return vMsgError = "Conexión inválida";
                }
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return vMsgError;

            }
            catch (Exception m)
            {
                _Transaccion.RollBack();
                Metodos.Save_Msg(this, m.Message, "TipoCxC_Guardar");
                return m.Message;
            }
        }
        /// <summary>
        /// Deletes a receivable type by id and Empresa and records the modifying user, following
        /// TipoAccionInformativa_Eliminar with the extra company key.
        /// </summary>
        public string TipoCxC_Eliminar(string pConexion, int pId, int pEmpresa, string pUsuarioM)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string vMsgError = "";
                if (ValidarConexion(pConexion))
                {
                    _TipoCxC = new TTipoCxC(_Transaccion.Conexion);
                    _TipoCxC.Cols.id = pId;
                    _TipoCxC.Cols.Empresa = pEmpresa;
                    _TipoCxC.Cols.Usuario_Modifica = pUsuarioM;
                    if (!_TipoCxC.Eliminar())
                    {
                        _Transaccion.RollBack();
                        return vMsgError = _TipoCxC.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return vMsgError = "Conexión inválida";
                }
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return vMsgError;
            }
            catch (Exception m)
            {
                _Transaccion.RollBack();
                Metodos.Save_Msg(this, m.Message, "TipoCxC_Eliminar ");
                return m.Message;
            }
        }
        #endregion
        #region Tabla 7LZZX - TipoDocumentos
        /// <summary>
        /// Reads one document type by Id and Empresa. Id is a short here, unlike the int ids of the
        /// other lookup tables, so it only takes values from -32768 to 32767.
        /// </summary>
        public TRegTipoDocumentos TipoDocumentos_Consulta(string pConexion,short pId, int pEmpresa)
        {
            TRegTipoDocumentos vCols = new TRegTipoDocumentos();
            try
            {
                _TipoDocumentos = new TTipoDocumentos(_Transaccion.Conexion);
                if (ValidarConexion(pConexion))
                {
                    _TipoDocumentos.Cols.Id = pId;
                    _TipoDocumentos.Cols.Empresa = pEmpresa;
                    if (_TipoDocumentos.ListKey())
                    {
                        vCols = _TipoDocumentos.Cols;
                    }
                    else
                    {
                        // On a ListKey failure the empty record from above is returned with only
                        // MsgError set.
                        vCols.MsgError = _TipoDocumentos.MsgError;
                    }
                }
                else
                {
                    TRegTipoDocumentos vReg = new TRegTipoDocumentos();
                    vReg.MsgError = "Conexión inválida";
                    vCols = vReg;
                }

                _Transaccion.Conexion.Close();
                return vCols;
            }
            catch (Exception m)
            {
                TRegTipoDocumentos vReg = new TRegTipoDocumentos();
                vReg.MsgError = m.Message;
                vCols = vReg;
                Metodos.Save_Msg(this, m.Message, "TipoDocumentos_Consulta ");
                return vCols;
            }
        }
        /// <summary>
        /// Lists document types matching pParam; any failure comes back as a one-element list
        /// carrying MsgError instead of an empty list.
        /// </summary>
        public List<TRegTipoDocumentos> TipoDocumentos_Lista(string pConexion, ParamFilter pParam)
        {
            List<TRegTipoDocumentos> vLista = new List<TRegTipoDocumentos>();
            try
            {
                _TipoDocumentos = new TTipoDocumentos(_Transaccion.Conexion);
                if (ValidarConexion(pConexion))
                {
                    if (_TipoDocumentos.Listar(pParam))
                    {
                        vLista = _TipoDocumentos.ColsList;
                    }
                    else
                    {
                        TRegTipoDocumentos vReg = new TRegTipoDocumentos();
                        vReg.MsgError = _TipoDocumentos.MsgError;
                        vLista.Add(vReg);
                    }
                }
                else
                {
                    TRegTipoDocumentos vReg = new TRegTipoDocumentos();
                    vReg.MsgError = "Conexión inválida";
                    vLista = new List<TRegTipoDocumentos> { vReg };
                }
                _Transaccion.Conexion.Close();
                return vLista;

            }
            catch (Exception m)
            {
                TRegTipoDocumentos vReg = new TRegTipoDocumentos();
                vReg.MsgError = m.Message;
                vLista = new List<TRegTipoDocumentos> { vReg };

                Metodos.Save_Msg(this, m.Message, "TipoDocumentos_Lista");
                return vLista;
            }
        }
        /// <summary>
        /// Updates a document type from the caller's whole record in a transaction, returning an
        /// empty string when it committed.
        /// </summary>
        public string TipoDocumentos_Modificar(string pConexion, TRegTipoDocumentos pTipoDocumentos)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string vMsgError = "";
                if (ValidarConexion(pConexion))
                {
                    _TipoDocumentos = new TTipoDocumentos(_Transaccion.Conexion) { Cols = pTipoDocumentos };
                    if (!_TipoDocumentos.Modificar())
                    {
                        _Transaccion.RollBack();
                        return vMsgError = _TipoDocumentos.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return vMsgError = "Conexión inválida";
                }
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return vMsgError;

            }
            catch (Exception m)
            {
                _Transaccion.RollBack();
                Metodos.Save_Msg(this, m.Message, "TipoDocumentos_Modificar ");
                return m.Message;
            }
        }
        /// <summary>
        /// Inserts a document type under the same transaction and result rules as
        /// TipoDocumentos_Modificar.
        /// </summary>
        public string TipoDocumentos_Guardar(string pConexion, TRegTipoDocumentos pTipoDocumentos)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string vMsgError = "";
                if (ValidarConexion(pConexion))
                {
                    _TipoDocumentos = new TTipoDocumentos(_Transaccion.Conexion) { Cols = pTipoDocumentos };
                    if (!_TipoDocumentos.Guardar())
                    {
                        _Transaccion.RollBack();
                        return vMsgError = _TipoDocumentos.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return vMsgError = "Conexión inválida";
                }
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return vMsgError;

            }
            catch (Exception m)
            {
                _Transaccion.RollBack();
                Metodos.Save_Msg(this, m.Message, "TipoDocumentos_Guardar");
                return m.Message;
            }
        }
        /// <summary>
        /// Deletes a document type by its short Id and Empresa; unlike the other lookup deletions,
        /// no modifying user is set on Cols before Eliminar.
        /// </summary>
        public string TipoDocumentos_Eliminar(string pConexion, short pId, int pEmpresa)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string vMsgError = "";
                if (ValidarConexion(pConexion))
                {
                    _TipoDocumentos = new TTipoDocumentos(_Transaccion.Conexion);
                    _TipoDocumentos.Cols.Id = pId;
                    _TipoDocumentos.Cols.Empresa = pEmpresa;
                    if (!_TipoDocumentos.Eliminar())
                    {
                        _Transaccion.RollBack();
                        return vMsgError = _TipoDocumentos.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return vMsgError = "Conexión inválida";
                }
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return vMsgError;
            }
            catch (Exception m)
            {
                _Transaccion.RollBack();
                Metodos.Save_Msg(this, m.Message, "TipoDocumentos_Eliminar ");
                return m.Message;
            }
        }
        #endregion
        #region Tabla 7LZXH - TipoIncapacidad
        /// <summary>
        /// Reads one incapacity type by id alone, with the same result rules as the other Consulta
        /// methods: the loaded Cols on success, otherwise a record carrying MsgError.
        /// </summary>
        public TRegTipoIncapacidad TipoIncapacidad_Consulta(string pConexion, int pId)
        {
            TRegTipoIncapacidad vCols = new TRegTipoIncapacidad();
            try
            {
                _TipoIncapacidad = new TTipoIncapacidad(_Transaccion.Conexion);
                if (ValidarConexion(pConexion))
                {
                    _TipoIncapacidad.Cols.id = pId;
                    if (_TipoIncapacidad.ListKey())
                    {
                        vCols = _TipoIncapacidad.Cols;
                    }
                    else
                    {
                        // A ListKey failure leaves the default-valued record from above with only
                        // MsgError filled in.
                        vCols.MsgError = _TipoIncapacidad.MsgError;
                    }
                }
                else
                {
                    TRegTipoIncapacidad vReg = new TRegTipoIncapacidad();
                    vReg.MsgError = "Conexión inválida";
                    vCols = vReg;
                }

                _Transaccion.Conexion.Close();
                return vCols;
            }
            catch (Exception m)
            {
                // For an exception a fresh record is returned with the message, after it is logged
                // under this method's name.
                TRegTipoIncapacidad vReg = new TRegTipoIncapacidad();
                vReg.MsgError = m.Message;
                vCols = vReg;
                Metodos.Save_Msg(this, m.Message, "TipoIncapacidad_Consulta ");
                return vCols;
            }
        }
        #endregion
    }
}
