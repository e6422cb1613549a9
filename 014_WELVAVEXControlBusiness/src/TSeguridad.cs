/*
 * Provides create, read, list, update and delete calls for the security tables (option-validation
 * log, per-branch updater data, company–role and company–user links, schedule details,
 * schedule–user links, menus, menu options, access profiles and users), plus login, password
 * change and menu building. Each call builds a table-access object on the inherited security
 * connection `_TransaccionSEG.Conexion` and passes its work to that object. Most calls first check
 * the caller's connection string with `ValidarConexion`. Most report problems as data rather than
 * exceptions: a record or a one-item list carrying `MsgError`, or a string that is either a key or
 * an error text. Write calls begin a transaction on `_TransaccionSEG` before that check, roll back
 * on every failure path and commit only after the table call succeeds. The access-profile methods
 * and the two storeList methods report failure by throwing instead.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using WELVAVEX.AccesoTablas;
using WELVAVEX.Mensajes;
using WELVAVEX.Seguridad;

namespace WELVAVEX.ControlBusiness
{
    /// <summary>
    /// Every public method works through the one `_TransaccionSEG` object inherited from
    /// `TControlBusiness`, so all calls on an instance share a single connection and a single
    /// transaction state. The `pConexion` argument is only handed to `ValidarConexion`. The table
    /// objects are always built on the connection the base class holds, never on that string.
    /// </summary>
    public class TSeguridad : TControlBusiness
    {
        /// <summary>
        /// These table-access fields are reassigned to a new instance by each method before use, so
        /// none of them carries rows or errors from one call into the next. Every one is built on
        /// `_TransaccionSEG.Conexion`, except `_ParamGrals`.
        /// </summary>
        private TSegDatosActualizador _DatosActualizador;
        private TSegBitacoraValidacionOpcion _BitacoraValidacionOpcion;
        private TSegEmpresaxRol _EmpresaxRol;
        private TSegEmpresaxUsuario _EmpresaxUsuario;
        private TSegHorarioDetalle _HorarioDetalle;
        private TSegHorarioxUsuario _HorarioxUsuario;
        /// <summary>
        /// Used only by `Seg_Usuario_Generar_Menu` to read the "Pais_Interfaz" parameter. It is
        /// built on `_Transaccion.Conexion`, the general-context connection, rather than the
        /// security one.
        /// </summary>
        private WELVAVEX.Generales.TParamGenerales _ParamGrals;
        private TSegMenu _Menu;
        private TSegMenuXPerfil _MenuXPerfil;
        private TSegMenuOpciones _MenuOpciones;
        private TSegMenuOpcionesXPerfil _MenuOpcionesXPerfil;
        private TSegModulo _Modulo;
        private TSegPerfilAcceso _PerfilAcceso;
        private TSegUsuario _Usuario;

        /// <summary>
        /// The two GalvoVel values passed to the base class select the general and the security
        /// context that this facade works in.
        /// </summary>
        public TSeguridad() : base(GalvoVel.General, GalvoVel.Seguridad)
        {
        }

        #region BitacoraValidacionOpcion
        /// <summary>
        /// Looks up one log entry by its five key values: module, menu, option, user and validation
        /// timestamp. When `ListKey` finds nothing, the result is the fresh record created at the
        /// top, not null, so callers must inspect fields. An invalid connection yields a record
        /// whose `MsgError` is "Conexión inválida". An exception yields a record carrying the
        /// exception text, and that text is also logged by `Metodos.Save_Msg`. No transaction is
        /// opened for this read.
        /// </summary>
        public TRegSegBitacoraValidacionOpcion BitacoraValidacionOpcion_Consulta(string pConexion, short pModulo_Id, short pMenu_Id, short pOpcion_Id, Int32 pUsuario_Id, DateTime pBitacora_Fecha_Validacion)
        {
            TRegSegBitacoraValidacionOpcion oRet = new TRegSegBitacoraValidacionOpcion();

            try
            {
                _BitacoraValidacionOpcion = new TSegBitacoraValidacionOpcion(_TransaccionSEG.Conexion);
                if (ValidarConexion(pConexion))
                {
                    _BitacoraValidacionOpcion = new TSegBitacoraValidacionOpcion(_TransaccionSEG.Conexion);
                    // `ListKey` takes its key from these `Cols` values. On success the `Cols`
                    // object itself, and not a copy made here, becomes the returned record.
                    _BitacoraValidacionOpcion.Cols.Modulo_Id = pModulo_Id;
                    _BitacoraValidacionOpcion.Cols.Menu_Id = pMenu_Id;
                    _BitacoraValidacionOpcion.Cols.Opcion_Id = pOpcion_Id;
                    _BitacoraValidacionOpcion.Cols.Usuario_Id = pUsuario_Id;
                    _BitacoraValidacionOpcion.Cols.Bitacora_Fecha_Validacion = pBitacora_Fecha_Validacion;
                    if (_BitacoraValidacionOpcion.ListKey())
                    {
                        oRet = _BitacoraValidacionOpcion.Cols;
                    }
                }
                else
                {
                    TRegSegBitacoraValidacionOpcion _Reg = new TRegSegBitacoraValidacionOpcion();
                    _Reg.MsgError = "Conexión inválida";
                    oRet = _Reg;
                }

                _TransaccionSEG.Conexion.Close();
                return oRet;
            }
            catch (Exception err)
            {
                // This method opens no transaction, so the catch only builds the error record. The
                // label passed to `Save_Msg` identifies the method in the message log.
                TRegSegBitacoraValidacionOpcion _Reg = new TRegSegBitacoraValidacionOpcion();
                _Reg.MsgError = err.Message;
                oRet = _Reg;
                Metodos.Save_Msg(this, err.Message, "BitacoraValidacionOpcion_Consulta ");
                return oRet;
            }
        }

        /// <summary>
        /// Hands the caller's filter straight to the table object's `Listar`. On success it returns
        /// that object's `ColsList`. On a listing failure, an invalid connection or an exception,
        /// it returns a list of exactly one record whose `MsgError` holds the text. A caller
        /// therefore tells an error apart from data only by checking `MsgError` on the items.
        /// </summary>
        public List<TRegSegBitacoraValidacionOpcion> BitacoraValidacionOpcion_Listar(string pConexion, ParamFilter pParam)
        {
            List<TRegSegBitacoraValidacionOpcion> oRet = new List<TRegSegBitacoraValidacionOpcion>();

            try
            {
                if (ValidarConexion(pConexion))
                {
                    _BitacoraValidacionOpcion = new TSegBitacoraValidacionOpcion(_TransaccionSEG.Conexion);
                    if (_BitacoraValidacionOpcion.Listar(pParam))
                    {
                        oRet = _BitacoraValidacionOpcion.ColsList;
                    }
                    else
                    {
                        TRegSegBitacoraValidacionOpcion _Reg = new TRegSegBitacoraValidacionOpcion();
                        _Reg.MsgError = _BitacoraValidacionOpcion.MsgError;
                        oRet.Add(_Reg);
                    }
                }
                else
                {
                    TRegSegBitacoraValidacionOpcion _Reg = new TRegSegBitacoraValidacionOpcion();
                    _Reg.MsgError = "Conexión inválida";
                    oRet.Add(_Reg);
                }

                _TransaccionSEG.Conexion.Close();
                return oRet;
            }
            catch (Exception err)
            {
                _TransaccionSEG.RollBack();
                TRegSegBitacoraValidacionOpcion _Reg = new TRegSegBitacoraValidacionOpcion();
                _Reg.MsgError = err.Message;
                oRet.Add(_Reg);
                Metodos.Save_Msg(this, err.Message, "BitacoraValidacionOpcion_Listar ");
                return oRet;
            }
        }

        /// <summary>
        /// Begins the transaction before the connection is validated, so even the "Conexión
        /// inválida" path rolls back before returning. A failed `Guardar` rolls back and returns
        /// the table object's `MsgError`. Exceptions also roll back, are logged, and return their
        /// message. Every outcome comes back as a plain string.
        /// </summary>
        public string BitacoraValidacionOpcion_Guardar(string pConexion, TRegSegBitacoraValidacionOpcion pBitacoraValidacionOpcion)
        {
            try
            {
                _TransaccionSEG.BeginTransaction();
                string _Result = "";
                if (ValidarConexion(pConexion))
                {
                    _BitacoraValidacionOpcion = new TSegBitacoraValidacionOpcion(_TransaccionSEG.Conexion);
                    _BitacoraValidacionOpcion.Cols = pBitacoraValidacionOpcion;
                    if (!_BitacoraValidacionOpcion.Guardar())
                    {
                        _TransaccionSEG.RollBack();
                        return _Result = _BitacoraValidacionOpcion.MsgError;
                    }
                    // On success the record's `Consecutivo` is returned as text; for example, 57
                    // becomes "57". Because error texts travel through the same string, callers
                    // must distinguish a key from a message by its content.
                    _Result = _BitacoraValidacionOpcion.Cols.Consecutivo.ToString();
                }
                else
                {
                    _TransaccionSEG.RollBack();
                    return _Result = "Conexión inválida";
                }

                // `Commit` comes before `Close` so the work is finalised while the connection that
                // carries the transaction is still open. The connection is closed only on this
                // success path.
                _TransaccionSEG.Commit();
                _TransaccionSEG.Conexion.Close();
                return _Result;
            }
            catch (Exception err)
            {
                _TransaccionSEG.RollBack();
                Metodos.Save_Msg(this, err.Message, "BitacoraValidacionOpcion_Guardar ");
                return err.Message;
            }
        }

        /// <summary>
        /// Same transaction flow as `Guardar`, using `Modificar`. Success returns an empty string,
        /// so callers should treat any non-empty result as a failure message.
        /// </summary>
        public string BitacoraValidacionOpcion_Modificar(string pConexion, TRegSegBitacoraValidacionOpcion pBitacoraValidacionOpcion)
        {
            try
            {
                _TransaccionSEG.BeginTransaction();
                string _Result = "";
                if (ValidarConexion(pConexion))
                {
                    _BitacoraValidacionOpcion = new TSegBitacoraValidacionOpcion(_TransaccionSEG.Conexion);
                    _BitacoraValidacionOpcion.Cols = pBitacoraValidacionOpcion;
                    if (!_BitacoraValidacionOpcion.Modificar())
                    {
                        _TransaccionSEG.RollBack();
                        return _Result = _BitacoraValidacionOpcion.MsgError;
                    }
                }
                else
                {
                    _TransaccionSEG.RollBack();
                    return _Result = "Conexión inválida";
                }

                _TransaccionSEG.Commit();
                _TransaccionSEG.Conexion.Close();
                return _Result;
            }
            catch (Exception err)
            {
                _TransaccionSEG.RollBack();
                Metodos.Save_Msg(this, err.Message, "BitacoraValidacionOpcion_Modificar ");
                return err.Message;
            }
        }

        /// <summary>
        /// Deletes one log entry identified by the same five key values that
        /// `BitacoraValidacionOpcion_Consulta` uses. The values are written into a fresh `Cols`
        /// before `Eliminar`. An empty string means the delete committed.
        /// </summary>
        public string BitacoraValidacionOpcion_Eliminar(string pConexion, short pModulo_Id, short pMenu_Id, short pOpcion_Id, Int32 pUsuario_Id, DateTime pBitacora_Fecha_Validacion)
        {
            try
            {
                _TransaccionSEG.BeginTransaction();
                string _Result = "";
                if (ValidarConexion(pConexion))
                {
                    _BitacoraValidacionOpcion = new TSegBitacoraValidacionOpcion(_TransaccionSEG.Conexion);
                    _BitacoraValidacionOpcion.Cols.Modulo_Id = pModulo_Id;
                    _BitacoraValidacionOpcion.Cols.Menu_Id = pMenu_Id;
                    _BitacoraValidacionOpcion.Cols.Opcion_Id = pOpcion_Id;
                    _BitacoraValidacionOpcion.Cols.Usuario_Id = pUsuario_Id;
                    _BitacoraValidacionOpcion.Cols.Bitacora_Fecha_Validacion = pBitacora_Fecha_Validacion;
                    if (!_BitacoraValidacionOpcion.Eliminar())
                    {
                        _TransaccionSEG.RollBack();
                        return _Result = _BitacoraValidacionOpcion.MsgError;
                    }
                }
                else
                {
                    _TransaccionSEG.RollBack();
                    return _Result = "Conexión inválida";
                }

                _TransaccionSEG.Commit();
                _TransaccionSEG.Conexion.Close();
                return _Result;
            }
            catch (Exception err)
            {
                _TransaccionSEG.RollBack();
                Metodos.Save_Msg(this, err.Message, "BitacoraValidacionOpcion_Eliminar ");
                return err.Message;
            }
        }
        #endregion

        #region DatosActualizador
        /// <summary>
        /// Reads the updater data row keyed by company, branch and module, all three `Int16`.
        /// Not-found, invalid-connection and exception cases follow the same record conventions as
        /// `BitacoraValidacionOpcion_Consulta`.
        /// </summary>
        public TRegDatosActualizador ModuloDatosActualizadorSucursal_Consulta(string pConexion, Int16 pEmp_Id, Int16 pSuc_id, Int16 pModulo_Id)
        {
            TRegDatosActualizador oRet = new TRegDatosActualizador();

            try
            {
                _DatosActualizador = new TSegDatosActualizador(_TransaccionSEG.Conexion);
                if (ValidarConexion(pConexion))
                {
                    _DatosActualizador = new TSegDatosActualizador(_TransaccionSEG.Conexion);
                    _DatosActualizador.Cols.Emp_Id = pEmp_Id;
                    _DatosActualizador.Cols.Suc_id = pSuc_id;
                    _DatosActualizador.Cols.Modulo_Id = pModulo_Id;
                    if (_DatosActualizador.ListKey())
                    {
                        oRet = _DatosActualizador.Cols;
                    }
                }
                else
                {
                    TRegDatosActualizador _Reg = new TRegDatosActualizador();
                    _Reg.MsgError = "Conexión inválida";
                    oRet = _Reg;
                }

                _TransaccionSEG.Conexion.Close();
                return oRet;
            }
            catch (Exception err)
            {
                TRegDatosActualizador _Reg = new TRegDatosActualizador();
                _Reg.MsgError = err.Message;
                oRet = _Reg;
                Metodos.Save_Msg(this, err.Message, "ModuloDatosActualizadorSucursal_Consulta ");
                return oRet;
            }
        }

        /// <summary>
        /// Filtered listing of updater data. Success returns the table object's `ColsList`; every
        /// failure returns a single record carrying `MsgError`.
        /// </summary>
        public List<TRegDatosActualizador> ModuloDatosActualizadorSucursal_Listar(string pConexion, ParamFilter pParam)
        {
            List<TRegDatosActualizador> oRet = new List<TRegDatosActualizador>();

            try
            {
                if (ValidarConexion(pConexion))
                {
                    _DatosActualizador = new TSegDatosActualizador(_TransaccionSEG.Conexion);
                    if (_DatosActualizador.Listar(pParam))
                    {
                        oRet = _DatosActualizador.ColsList;
                    }
                    else
                    {
                        TRegDatosActualizador _Reg = new TRegDatosActualizador();
                        _Reg.MsgError = _DatosActualizador.MsgError;
                        oRet.Add(_Reg);
                    }
                }
                else
                {
                    TRegDatosActualizador _Reg = new TRegDatosActualizador();
                    _Reg.MsgError = "Conexión inválida";
                    oRet.Add(_Reg);
                }

                _TransaccionSEG.Conexion.Close();
                return oRet;
            }
            catch (Exception err)
            {
                _TransaccionSEG.RollBack();
                TRegDatosActualizador _Reg = new TRegDatosActualizador();
                _Reg.MsgError = err.Message;
                oRet.Add(_Reg);
                Metodos.Save_Msg(this, err.Message, "ModuloDatosActualizadorSucursal_Listar ");
                return oRet;
            }
        }

        /// <summary>
        /// Saves updater data inside a transaction that is rolled back on an invalid connection, a
        /// failed `Guardar` or an exception.
        /// </summary>
        public string ModuloDatosActualizadorSucursal_Guardar(string pConexion, TRegDatosActualizador pModuloDatosActualizadorSucursal)
        {
            try
            {
                _TransaccionSEG.BeginTransaction();
                string _Result = "";
                if (ValidarConexion(pConexion))
                {
                    _DatosActualizador = new TSegDatosActualizador(_TransaccionSEG.Conexion);
                    _DatosActualizador.Cols = pModuloDatosActualizadorSucursal;
                    if (!_DatosActualizador.Guardar())
                    {
                        _TransaccionSEG.RollBack();
                        return _Result = _DatosActualizador.MsgError;
                    }
                    // Only the module part of the three-part key is returned. For example, a row
                    // with company 1, branch 2 and module 4 returns "4", so the caller cannot
                    // rebuild the full key from this result alone.
                    _Result = _DatosActualizador.Cols.Modulo_Id.ToString();
                }
                else
                {
                    _TransaccionSEG.RollBack();
                    return _Result = "Conexión inválida";
                }

                _TransaccionSEG.Commit();
                _TransaccionSEG.Conexion.Close();
                return _Result;
            }
            catch (Exception err)
            {
                _TransaccionSEG.RollBack();
                Metodos.Save_Msg(this, err.Message, "ModuloDatosActualizadorSucursal_Guardar ");
                return err.Message;
            }
        }

        /// <summary>
        /// Updates updater data inside a transaction. An empty string on return means the change
        /// was committed.
        /// </summary>
        public string ModuloDatosActualizadorSucursal_Modificar(string pConexion, TRegDatosActualizador pModuloDatosActualizadorSucursal)
        {
            try
            {
                _TransaccionSEG.BeginTransaction();
                string _Result = "";
                if (ValidarConexion(pConexion))
                {
                    _DatosActualizador = new TSegDatosActualizador(_TransaccionSEG.Conexion);
                    _DatosActualizador.Cols = pModuloDatosActualizadorSucursal;
                    if (!_DatosActualizador.Modificar())
                    {
                        _TransaccionSEG.RollBack();
                        return _Result = _DatosActualizador.MsgError;
                    }
                }
                else
                {
                    _TransaccionSEG.RollBack();
                    return _Result = "Conexión inválida";
                }

                _TransaccionSEG.Commit();
                _TransaccionSEG.Conexion.Close();
                return _Result;
            }
            catch (Exception err)
            {
                _TransaccionSEG.RollBack();
                Metodos.Save_Msg(this, err.Message, "ModuloDatosActualizadorSucursal_Modificar ");
                return err.Message;
            }
        }

        /// <summary>
        /// Deletes the updater row identified by company, branch and module. On `Eliminar` failure,
        /// or on an invalid connection, the transaction is rolled back and the message is returned.
        /// </summary>
        public string ModuloDatosActualizadorSucursal_Eliminar(string pConexion, Int16 pEmp_Id, Int16 pSuc_id, Int16 pModulo_Id)
        {
            try
            {
                _TransaccionSEG.BeginTransaction();
                string _Result = "";
                if (ValidarConexion(pConexion))
                {
                    _DatosActualizador = new TSegDatosActualizador(_TransaccionSEG.Conexion);
                    _DatosActualizador.Cols.Emp_Id = pEmp_Id;
                    _DatosActualizador.Cols.Suc_id = pSuc_id;
                    _DatosActualizador.Cols.Modulo_Id = pModulo_Id;
                    if (!_DatosActualizador.Eliminar())
                    {
                        _TransaccionSEG.RollBack();
                        return _Result = _DatosActualizador.MsgError;
                    }
                }
                else
                {
                    _TransaccionSEG.RollBack();
                    return _Result = "Conexión inválida";
                }

                _TransaccionSEG.Commit();
                _TransaccionSEG.Conexion.Close();
                return _Result;
            }
            catch (Exception err)
            {
                _TransaccionSEG.RollBack();
                Metodos.Save_Msg(this, err.Message, "ModuloDatosActualizadorSucursal_Eliminar ");
                return err.Message;
            }
        }
        #endregion

        #region EmpresaxRol
        /// <summary>
        /// Reads one company–role link keyed by a role id (`Int16`) and a company id (`Int32`). The
        /// result is a fresh empty record when no row matches.
        /// </summary>
        public TRegSegEmpresaxRol EmpresaxRol_Consulta(string pConexion, Int16 pRol_Id, Int32 pEmp_Id)
        {
            TRegSegEmpresaxRol oRet = new TRegSegEmpresaxRol();

            try
            {
                _EmpresaxRol = new TSegEmpresaxRol(_TransaccionSEG.Conexion);
                if (ValidarConexion(pConexion))
                {
                    _EmpresaxRol = new TSegEmpresaxRol(_TransaccionSEG.Conexion);
                    _EmpresaxRol.Cols.Rol_Id = pRol_Id;
                    _EmpresaxRol.Cols.Emp_Id = pEmp_Id;
                    if (_EmpresaxRol.ListKey())
                    {
                        oRet = _EmpresaxRol.Cols;
                    }
                }
                else
                {
                    TRegSegEmpresaxRol _Reg = new TRegSegEmpresaxRol();
                    _Reg.MsgError = "Conexión inválida";
                    oRet = _Reg;
                }

                _TransaccionSEG.Conexion.Close();
                return oRet;
            }
            catch (Exception err)
            {
                TRegSegEmpresaxRol _Reg = new TRegSegEmpresaxRol();
                _Reg.MsgError = err.Message;
                oRet = _Reg;
                Metodos.Save_Msg(this, err.Message, "EmpresaxRol_Consulta ");
                return oRet;
            }
        }

        /// <summary>
        /// Lists company–role links for the given filter. Errors arrive as a single record with
        /// `MsgError` set, never as an exception.
        /// </summary>
        public List<TRegSegEmpresaxRol> EmpresaxRol_Listar(string pConexion, ParamFilter pParam)
        {
            List<TRegSegEmpresaxRol> oRet = new List<TRegSegEmpresaxRol>();

            try
            {
                if (ValidarConexion(pConexion))
                {
                    _EmpresaxRol = new TSegEmpresaxRol(_TransaccionSEG.Conexion);
                    if (_EmpresaxRol.Listar(pParam))
                    {
                        oRet = _EmpresaxRol.ColsList;
                    }
                    else
                    {
                        TRegSegEmpresaxRol _Reg = new TRegSegEmpresaxRol();
                        _Reg.MsgError = _EmpresaxRol.MsgError;
                        oRet.Add(_Reg);
                    }
                }
                else
                {
                    TRegSegEmpresaxRol _Reg = new TRegSegEmpresaxRol();
                    _Reg.MsgError = "Conexión inválida";
                    oRet.Add(_Reg);
                }

                _TransaccionSEG.Conexion.Close();
                return oRet;
            }
            catch (Exception err)
            {
                _TransaccionSEG.RollBack();
                TRegSegEmpresaxRol _Reg = new TRegSegEmpresaxRol();
                _Reg.MsgError = err.Message;
                oRet.Add(_Reg);
                Metodos.Save_Msg(this, err.Message, "EmpresaxRol_Listar ");
                return oRet;
            }
        }

        /// <summary>
        /// Inserts a company–role link in its own transaction. On success it returns only the role
        /// id as text, even though the key also includes the company id.
        /// </summary>
        public string EmpresaxRol_Guardar(string pConexion, TRegSegEmpresaxRol pEmpresaxRol)
        {
            try
            {
                _TransaccionSEG.BeginTransaction();
                string _Result = "";
                if (ValidarConexion(pConexion))
                {
                    _EmpresaxRol = new TSegEmpresaxRol(_TransaccionSEG.Conexion);
                    _EmpresaxRol.Cols = pEmpresaxRol;
                    if (!_EmpresaxRol.Guardar())
                    {
                        _TransaccionSEG.RollBack();
                        return _Result = _EmpresaxRol.MsgError;
                    }
                    _Result = _EmpresaxRol.Cols.Rol_Id.ToString();
                }
                else
                {
                    _TransaccionSEG.RollBack();
                    return _Result = "Conexión inválida";
                }

                _TransaccionSEG.Commit();
                _TransaccionSEG.Conexion.Close();
                return _Result;
            }
            catch (Exception err)
            {
                _TransaccionSEG.RollBack();
                Metodos.Save_Msg(this, err.Message, "EmpresaxRol_Guardar ");
                return err.Message;
            }
        }

        /// <summary>
        /// Updates a company–role link. An empty string means committed; any other text is an error
        /// message and the transaction was rolled back.
        /// </summary>
        public string EmpresaxRol_Modificar(string pConexion, TRegSegEmpresaxRol pEmpresaxRol)
        {
            try
            {
                _TransaccionSEG.BeginTransaction();
                string _Result = "";
                if (ValidarConexion(pConexion))
                {
                    _EmpresaxRol = new TSegEmpresaxRol(_TransaccionSEG.Conexion);
                    _EmpresaxRol.Cols = pEmpresaxRol;
                    if (!_EmpresaxRol.Modificar())
                    {
                        _TransaccionSEG.RollBack();
                        return _Result = _EmpresaxRol.MsgError;
                    }
                }
                else
                {
                    _TransaccionSEG.RollBack();
                    return _Result = "Conexión inválida";
                }

                _TransaccionSEG.Commit();
                _TransaccionSEG.Conexion.Close();
                return _Result;
            }
            catch (Exception err)
            {
                _TransaccionSEG.RollBack();
                Metodos.Save_Msg(this, err.Message, "EmpresaxRol_Modificar ");
                return err.Message;
            }
        }

        /// <summary>
        /// Deletes the company–role link for the given role and company. The ids go into a fresh
        /// `Cols` that `Eliminar` reads.
        /// </summary>
        public string EmpresaxRol_Eliminar(string pConexion, Int16 pRol_Id, Int32 pEmp_Id)
        {
            try
            {
                _TransaccionSEG.BeginTransaction();
                string _Result = "";
                if (ValidarConexion(pConexion))
                {
                    _EmpresaxRol = new TSegEmpresaxRol(_TransaccionSEG.Conexion);
                    _EmpresaxRol.Cols.Rol_Id = pRol_Id;
                    _EmpresaxRol.Cols.Emp_Id = pEmp_Id;
                    if (!_EmpresaxRol.Eliminar())
                    {
                        _TransaccionSEG.RollBack();
                        return _Result = _EmpresaxRol.MsgError;
                    }
                }
                else
                {
                    _TransaccionSEG.RollBack();
                    return _Result = "Conexión inválida";
                }

                _TransaccionSEG.Commit();
                _TransaccionSEG.Conexion.Close();
                return _Result;
            }
            catch (Exception err)
            {
                _TransaccionSEG.RollBack();
                Metodos.Save_Msg(this, err.Message, "EmpresaxRol_Eliminar ");
                return err.Message;
            }
        }
        #endregion

        #region EmpresaxUsuario
        /// <summary>
        /// Reads a company–user link keyed by `Emp_Id` (`Int32`) and `Usuario_Id` (`Int16`). This
        /// user id is narrower than the `Int32` user id taken by the log methods, so users numbered
        /// above 32767 cannot be passed here.
        /// </summary>
        public TRegSegEmpresaxUsuario EmpresaxUsuario_Consulta(string pConexion, Int32 pEmp_Id, Int16 pUsuario_Id)
        {
            TRegSegEmpresaxUsuario oRet = new TRegSegEmpresaxUsuario();

            try
            {
                _EmpresaxUsuario = new TSegEmpresaxUsuario(_TransaccionSEG.Conexion);
                if (ValidarConexion(pConexion))
                {
                    _EmpresaxUsuario = new TSegEmpresaxUsuario(_TransaccionSEG.Conexion);
                    _EmpresaxUsuario.Cols.Emp_Id = pEmp_Id;
                    _EmpresaxUsuario.Cols.Usuario_Id = pUsuario_Id;
                    if (_EmpresaxUsuario.ListKey())
                    {
                        oRet = _EmpresaxUsuario.Cols;
                    }
                }
                else
                {
                    TRegSegEmpresaxUsuario _Reg = new TRegSegEmpresaxUsuario();
                    _Reg.MsgError = "Conexión inválida";
                    oRet = _Reg;
                }

                _TransaccionSEG.Conexion.Close();
                return oRet;
            }
            catch (Exception err)
            {
                TRegSegEmpresaxUsuario _Reg = new TRegSegEmpresaxUsuario();
                _Reg.MsgError = err.Message;
                oRet = _Reg;
                Metodos.Save_Msg(this, err.Message, "EmpresaxUsuario_Consulta ");
                return oRet;
            }
        }

        /// <summary>
        /// Lists company–user links by filter, with the same one-error-record convention as the
        /// other `Listar` wrappers.
        /// </summary>
        public List<TRegSegEmpresaxUsuario> EmpresaxUsuario_Listar(string pConexion, ParamFilter pParam)
        {
            List<TRegSegEmpresaxUsuario> oRet = new List<TRegSegEmpresaxUsuario>();

            try
            {
                if (ValidarConexion(pConexion))
                {
                    _EmpresaxUsuario = new TSegEmpresaxUsuario(_TransaccionSEG.Conexion);
                    if (_EmpresaxUsuario.Listar(pParam))
                    {
                        oRet = _EmpresaxUsuario.ColsList;
                    }
                    else
                    {
                        TRegSegEmpresaxUsuario _Reg = new TRegSegEmpresaxUsuario();
                        _Reg.MsgError = _EmpresaxUsuario.MsgError;
                        oRet.Add(_Reg);
                    }
                }
                else
                {
                    TRegSegEmpresaxUsuario _Reg = new TRegSegEmpresaxUsuario();
                    _Reg.MsgError = "Conexión inválida";
                    oRet.Add(_Reg);
                }

                _TransaccionSEG.Conexion.Close();
                return oRet;
            }
            catch (Exception err)
            {
                _TransaccionSEG.RollBack();
                TRegSegEmpresaxUsuario _Reg = new TRegSegEmpresaxUsuario();
                _Reg.MsgError = err.Message;
                oRet.Add(_Reg);
                Metodos.Save_Msg(this, err.Message, "EmpresaxUsuario_Listar ");
                return oRet;
            }
        }

        /// <summary>
        /// Inserts a company–user link. On success it returns the company id as text; for example,
        /// company 3 gives "3", whichever user was linked.
        /// </summary>
        public string EmpresaxUsuario_Guardar(string pConexion, TRegSegEmpresaxUsuario pEmpresaxUsuario)
        {
            try
            {
                _TransaccionSEG.BeginTransaction();
                string _Result = "";
                if (ValidarConexion(pConexion))
                {
                    _EmpresaxUsuario = new TSegEmpresaxUsuario(_TransaccionSEG.Conexion);
                    _EmpresaxUsuario.Cols = pEmpresaxUsuario;
                    if (!_EmpresaxUsuario.Guardar())
                    {
                        _TransaccionSEG.RollBack();
                        return _Result = _EmpresaxUsuario.MsgError;
                    }
                    _Result = _EmpresaxUsuario.Cols.Emp_Id.ToString();
                }
                else
                {
                    _TransaccionSEG.RollBack();
                    return _Result = "Conexión inválida";
                }

                _TransaccionSEG.Commit();
                _TransaccionSEG.Conexion.Close();
                return _Result;
            }
            catch (Exception err)
            {
                _TransaccionSEG.RollBack();
                Metodos.Save_Msg(this, err.Message, "EmpresaxUsuario_Guardar ");
                return err.Message;
            }
        }

        /// <summary>
        /// Updates a company–user link inside a transaction and returns an empty string when the
        /// commit was reached.
        /// </summary>
        public string EmpresaxUsuario_Modificar(string pConexion, TRegSegEmpresaxUsuario pEmpresaxUsuario)
        {
            try
            {
                _TransaccionSEG.BeginTransaction();
                string _Result = "";
                if (ValidarConexion(pConexion))
                {
                    _EmpresaxUsuario = new TSegEmpresaxUsuario(_TransaccionSEG.Conexion);
                    _EmpresaxUsuario.Cols = pEmpresaxUsuario;
                    if (!_EmpresaxUsuario.Modificar())
                    {
                        _TransaccionSEG.RollBack();
                        return _Result = _EmpresaxUsuario.MsgError;
                    }
                }
                else
                {
                    _TransaccionSEG.RollBack();
                    return _Result = "Conexión inválida";
                }

                _TransaccionSEG.Commit();
                _TransaccionSEG.Conexion.Close();
                return _Result;
            }
            catch (Exception err)
            {
                _TransaccionSEG.RollBack();
                Metodos.Save_Msg(this, err.Message, "EmpresaxUsuario_Modificar ");
                return err.Message;
            }
        }

        /// <summary>
        /// Deletes one company–user link by company and user. The key types match
        /// `EmpresaxUsuario_Consulta`.
        /// </summary>
        public string EmpresaxUsuario_Eliminar(string pConexion, Int32 pEmp_Id, Int16 pUsuario_Id)
        {
            try
            {
                _TransaccionSEG.BeginTransaction();
                string _Result = "";
                if (ValidarConexion(pConexion))
                {
                    _EmpresaxUsuario = new TSegEmpresaxUsuario(_TransaccionSEG.Conexion);
                    _EmpresaxUsuario.Cols.Emp_Id = pEmp_Id;
                    _EmpresaxUsuario.Cols.Usuario_Id = pUsuario_Id;
                    if (!_EmpresaxUsuario.Eliminar())
                    {
                        _TransaccionSEG.RollBack();
                        return _Result = _EmpresaxUsuario.MsgError;
                    }
                }
                else
                {
                    _TransaccionSEG.RollBack();
                    return _Result = "Conexión inválida";
                }

                _TransaccionSEG.Commit();
                _TransaccionSEG.Conexion.Close();
                return _Result;
            }
            catch (Exception err)
            {
                _TransaccionSEG.RollBack();
                Metodos.Save_Msg(this, err.Message, "EmpresaxUsuario_Eliminar ");
                return err.Message;
            }
        }
        #endregion

        #region HorarioDetalle
        /// <summary>
        /// Reads one schedule detail row keyed by schedule id, day and entry time. `pDia` goes into
        /// `Horario_Dia` and `pHora_Entrada` into `Horario_Hora_Entrada`, so the `DateTime` must
        /// match the stored entry time for `ListKey` to succeed.
        /// </summary>
        public TRegSegHorarioDetalle HorarioDetalle_Consulta(string pConexion, Int16 pHorario_Id, Int16 pDia, DateTime pHora_Entrada)
        {
            TRegSegHorarioDetalle oRet = new TRegSegHorarioDetalle();

            try
            {
                _HorarioDetalle = new TSegHorarioDetalle(_TransaccionSEG.Conexion);
                if (ValidarConexion(pConexion))
                {
                    _HorarioDetalle = new TSegHorarioDetalle(_TransaccionSEG.Conexion);
                    _HorarioDetalle.Cols.Horario_Id = pHorario_Id;
                    _HorarioDetalle.Cols.Horario_Dia = pDia;
                    _HorarioDetalle.Cols.Horario_Hora_Entrada = pHora_Entrada;
                    if (_HorarioDetalle.ListKey())
                    {
                        oRet = _HorarioDetalle.Cols;
                    }
                }
                else
                {
                    TRegSegHorarioDetalle _Reg = new TRegSegHorarioDetalle();
                    _Reg.MsgError = "Conexión inválida";
                    oRet = _Reg;
                }

                _TransaccionSEG.Conexion.Close();
                return oRet;
            }
            catch (Exception err)
            {
                TRegSegHorarioDetalle _Reg = new TRegSegHorarioDetalle();
                _Reg.MsgError = err.Message;
                oRet = _Reg;
                Metodos.Save_Msg(this, err.Message, "HorarioDetalle_Consulta ");
                return oRet;
            }
        }

        /// <summary>
        /// Lists schedule detail rows for a filter. Failures become a single record holding the
        /// error text.
        /// </summary>
        public List<TRegSegHorarioDetalle> HorarioDetalle_Listar(string pConexion, ParamFilter pParam)
        {
            List<TRegSegHorarioDetalle> oRet = new List<TRegSegHorarioDetalle>();

            try
            {
                if (ValidarConexion(pConexion))
                {
                    _HorarioDetalle = new TSegHorarioDetalle(_TransaccionSEG.Conexion);
                    if (_HorarioDetalle.Listar(pParam))
                    {
                        oRet = _HorarioDetalle.ColsList;
                    }
                    else
                    {
                        TRegSegHorarioDetalle _Reg = new TRegSegHorarioDetalle();
                        _Reg.MsgError = _HorarioDetalle.MsgError;
                        oRet.Add(_Reg);
                    }
                }
                else
                {
                    TRegSegHorarioDetalle _Reg = new TRegSegHorarioDetalle();
                    _Reg.MsgError = "Conexión inválida";
                    oRet.Add(_Reg);
                }

                _TransaccionSEG.Conexion.Close();
                return oRet;
            }
            catch (Exception err)
            {
                _TransaccionSEG.RollBack();
                TRegSegHorarioDetalle _Reg = new TRegSegHorarioDetalle();
                _Reg.MsgError = err.Message;
                oRet.Add(_Reg);
                Metodos.Save_Msg(this, err.Message, "HorarioDetalle_Listar ");
                return oRet;
            }
        }

        /// <summary>
        /// Inserts a schedule detail row in a transaction that is rolled back on any failure.
        /// </summary>
        public string HorarioDetalle_Guardar(string pConexion, TRegSegHorarioDetalle pHorarioDetalle)
        {
            try
            {
                _TransaccionSEG.BeginTransaction();
                string _Result = "";
                if (ValidarConexion(pConexion))
                {
                    _HorarioDetalle = new TSegHorarioDetalle(_TransaccionSEG.Conexion);
                    _HorarioDetalle.Cols = pHorarioDetalle;
                    if (!_HorarioDetalle.Guardar())
                    {
                        _TransaccionSEG.RollBack();
                        return _Result = _HorarioDetalle.MsgError;
                    }
                    // Returns the day value rather than the schedule id. For example, a row for
                    // schedule 10 on day 3 returns "3".
                    _Result = _HorarioDetalle.Cols.Horario_Dia.ToString();
                }
                else
                {
                    _TransaccionSEG.RollBack();
                    return _Result = "Conexión inválida";
                }

                _TransaccionSEG.Commit();
                _TransaccionSEG.Conexion.Close();
                return _Result;
            }
            catch (Exception err)
            {
                _TransaccionSEG.RollBack();
                Metodos.Save_Msg(this, err.Message, "HorarioDetalle_Guardar ");
                return err.Message;
            }
        }

        /// <summary>
        /// Updates a schedule detail row. An empty string means the change was committed.
        /// </summary>
        public string HorarioDetalle_Modificar(string pConexion, TRegSegHorarioDetalle pHorarioDetalle)
        {
            try
            {
                _TransaccionSEG.BeginTransaction();
                string _Result = "";
                if (ValidarConexion(pConexion))
                {
                    _HorarioDetalle = new TSegHorarioDetalle(_TransaccionSEG.Conexion);
                    _HorarioDetalle.Cols = pHorarioDetalle;
                    if (!_HorarioDetalle.Modificar())
                    {
                        _TransaccionSEG.RollBack();
                        return _Result = _HorarioDetalle.MsgError;
                    }
                }
                else
                {
                    _TransaccionSEG.RollBack();
                    return _Result = "Conexión inválida";
                }

                _TransaccionSEG.Commit();
                _TransaccionSEG.Conexion.Close();
                return _Result;
            }
            catch (Exception err)
            {
                _TransaccionSEG.RollBack();
                Metodos.Save_Msg(this, err.Message, "HorarioDetalle_Modificar ");
                return err.Message;
            }
        }

        /// <summary>
        /// Deletes the schedule detail identified by schedule id, day and entry time. The entry
        /// time must equal the stored value for the row to be matched.
        /// </summary>
        public string HorarioDetalle_Eliminar(string pConexion, Int16 pHorario_Id, Int16 pHorario_Dia, DateTime pHorario_Hora_Entrada)
        {
            try
            {
                _TransaccionSEG.BeginTransaction();
                string _Result = "";
                if (ValidarConexion(pConexion))
                {
                    _HorarioDetalle = new TSegHorarioDetalle(_TransaccionSEG.Conexion);
                    _HorarioDetalle.Cols.Horario_Id = pHorario_Id;
                    _HorarioDetalle.Cols.Horario_Dia = pHorario_Dia;
                    _HorarioDetalle.Cols.Horario_Hora_Entrada = pHorario_Hora_Entrada;
                    if (!_HorarioDetalle.Eliminar())
                    {
                        _TransaccionSEG.RollBack();
                        return _Result = _HorarioDetalle.MsgError;
                    }
                }
                else
                {
                    _TransaccionSEG.RollBack();
                    return _Result = "Conexión inválida";
                }

                _TransaccionSEG.Commit();
                _TransaccionSEG.Conexion.Close();
                return _Result;
            }
            catch (Exception err)
            {
                _TransaccionSEG.RollBack();
                Metodos.Save_Msg(this, err.Message, "HorarioDetalle_Eliminar ");
                return err.Message;
            }
        }
        #endregion

        #region HorarioxUsuario
        /// <summary>
        /// Reads a schedule–user link by user id and schedule id. Unlike the other regions, its
        /// table object exposes `List`, `Insert`, `Modify` and `Remove`, and these wrappers call
        /// those names. The result conventions are the same as the other lookups.
        /// </summary>
        public TRegSegHorarioxUsuario Seg_Horario_x_Usuario_ListKey(string pConexion, Int16 pUsuario_Id, Int16 pHorario_Id)
        {
            TRegSegHorarioxUsuario oRet = new TRegSegHorarioxUsuario();

            try
            {
                _HorarioxUsuario = new TSegHorarioxUsuario(_TransaccionSEG.Conexion);
                if (ValidarConexion(pConexion))
                {
                    _HorarioxUsuario = new TSegHorarioxUsuario(_TransaccionSEG.Conexion);
                    _HorarioxUsuario.Cols.Usuario_Id = pUsuario_Id;
                    _HorarioxUsuario.Cols.Horario_Id = pHorario_Id;
                    if (_HorarioxUsuario.ListKey())
                    {
                        oRet = _HorarioxUsuario.Cols;
                    }
                }
                else
                {
                    TRegSegHorarioxUsuario _Reg = new TRegSegHorarioxUsuario();
                    _Reg.MsgError = "Conexión inválida";
                    oRet = _Reg;
                }

                _TransaccionSEG.Conexion.Close();
                return oRet;
            }
            catch (Exception err)
            {
                TRegSegHorarioxUsuario _Reg = new TRegSegHorarioxUsuario();
                _Reg.MsgError = err.Message;
                oRet = _Reg;
                Metodos.Save_Msg(this, err.Message, "HorarioxUsuario_Consulta ");
                return oRet;
            }
        }

        /// <summary>
        /// Lists schedule–user links through the table object's `List` method. Errors come back as
        /// a one-item list.
        /// </summary>
        public List<TRegSegHorarioxUsuario> Seg_Horario_x_Usuario_List(string pConexion, ParamFilter pParam)
        {
            List<TRegSegHorarioxUsuario> oRet = new List<TRegSegHorarioxUsuario>();

            try
            {
                if (ValidarConexion(pConexion))
                {
                    _HorarioxUsuario = new TSegHorarioxUsuario(_TransaccionSEG.Conexion);
                    if (_HorarioxUsuario.List(pParam))
                    {
                        oRet = _HorarioxUsuario.ColsList;
                    }
                    else
                    {
                        TRegSegHorarioxUsuario _Reg = new TRegSegHorarioxUsuario();
                        _Reg.MsgError = _HorarioxUsuario.MsgError;
                        oRet.Add(_Reg);
                    }
                }
                else
                {
                    TRegSegHorarioxUsuario _Reg = new TRegSegHorarioxUsuario();
                    _Reg.MsgError = "Conexión inválida";
                    oRet.Add(_Reg);
                }

                _TransaccionSEG.Conexion.Close();
                return oRet;
            }
            catch (Exception err)
            {
                _TransaccionSEG.RollBack();
                TRegSegHorarioxUsuario _Reg = new TRegSegHorarioxUsuario();
                _Reg.MsgError = err.Message;
                oRet.Add(_Reg);
                Metodos.Save_Msg(this, err.Message, "HorarioxUsuario_Listar ");
                return oRet;
            }
        }

        /// <summary>
        /// Inserts a schedule–user link through `Insert` inside a transaction. On success it
        /// returns the schedule id as text.
        /// </summary>
        public string Seg_Horario_x_Usuario_Insert(string pConexion, TRegSegHorarioxUsuario pHorarioxUsuario)
        {
            try
            {
                _TransaccionSEG.BeginTransaction();
                string _Result = "";
                if (ValidarConexion(pConexion))
                {
                    _HorarioxUsuario = new TSegHorarioxUsuario(_TransaccionSEG.Conexion);
                    _HorarioxUsuario.Cols = pHorarioxUsuario;
                    if (!_HorarioxUsuario.Insert())
                    {
                        _TransaccionSEG.RollBack();
                        return _Result = _HorarioxUsuario.MsgError;
                    }
                    _Result = _HorarioxUsuario.Cols.Horario_Id.ToString();
                }
                else
                {
                    _TransaccionSEG.RollBack();
                    return _Result = "Conexión inválida";
                }

                _TransaccionSEG.Commit();
                _TransaccionSEG.Conexion.Close();
                return _Result;
            }
            catch (Exception err)
            {
                _TransaccionSEG.RollBack();
                Metodos.Save_Msg(this, err.Message, "HorarioxUsuario_Guardar ");
                return err.Message;
            }
        }

        /// <summary>
        /// Updates a schedule–user link through `Modify`. An empty string means the transaction
        /// committed.
        /// </summary>
        public string Seg_Horario_x_Usuario_Update(string pConexion, TRegSegHorarioxUsuario pHorarioxUsuario)
        {
            try
            {
                _TransaccionSEG.BeginTransaction();
                string _Result = "";
                if (ValidarConexion(pConexion))
                {
                    _HorarioxUsuario = new TSegHorarioxUsuario(_TransaccionSEG.Conexion);
                    _HorarioxUsuario.Cols = pHorarioxUsuario;
                    if (!_HorarioxUsuario.Modify())
                    {
                        _TransaccionSEG.RollBack();
                        return _Result = _HorarioxUsuario.MsgError;
                    }
                }
                else
                {
                    _TransaccionSEG.RollBack();
                    return _Result = "Conexión inválida";
                }

                _TransaccionSEG.Commit();
                _TransaccionSEG.Conexion.Close();
                return _Result;
            }
            catch (Exception err)
            {
                _TransaccionSEG.RollBack();
                Metodos.Save_Msg(this, err.Message, "Seg_Horario_x_Usuario_Insert");
                return err.Message;
            }
        }
        
        /// <summary>
        /// Removes the link for the given user and schedule through `Remove`, rolling back if it
        /// reports failure.
        /// </summary>
        public string Seg_Horario_x_Usuario_Delete(string pConexion, Int16 pUsuario_Id, Int16 pHorario_Id)
        {
            try
            {
                _TransaccionSEG.BeginTransaction();
                string _Result = "";
                if (ValidarConexion(pConexion))
                {
                    _HorarioxUsuario = new TSegHorarioxUsuario(_TransaccionSEG.Conexion);
                    _HorarioxUsuario.Cols.Usuario_Id = pUsuario_Id;
                    _HorarioxUsuario.Cols.Horario_Id = pHorario_Id;
                    if (!_HorarioxUsuario.Remove())
                    {
                        _TransaccionSEG.RollBack();
                        return _Result = _HorarioxUsuario.MsgError;
                    }
                }
                else
                {
                    _TransaccionSEG.RollBack();
                    return _Result = "Conexión inválida";
                }

                _TransaccionSEG.Commit();
                _TransaccionSEG.Conexion.Close();
                return _Result;
            }
            catch (Exception err)
            {
                _TransaccionSEG.RollBack();
                Metodos.Save_Msg(this, err.Message, "HorarioxUsuario_Eliminar ");
                return err.Message;
            }
        }
        #endregion

        #region Login
        /// <summary>
        /// Checks a login and password for a module by calling the table object's `Login`. The
        /// module id is passed as an argument rather than stored in `Cols`, and the enum is cast to
        /// `int` for `TipoValidacion`. A rejected login returns null rather than an error record.
        /// There is neither a connection check nor a try/catch, so exceptions from `Login` reach
        /// the caller.
        /// </summary>
        public TRegSegUsuario Seg_Usuario_Login(Int32 pModulo_Id, string pLogin, string pPassword, ESegTipoValidacion pTipoValidacion)
        {
            TRegSegUsuario _Usuario = null;
            TSegUsuario _Obj = new TSegUsuario(_TransaccionSEG.Conexion);
            _Obj.Cols.Login = pLogin;
            _Obj.Cols.Password = pPassword;
            _Obj.Cols.TipoValidacion = (int)pTipoValidacion;

            if (_Obj.Login(pModulo_Id))
            {
                _Usuario = _Obj.Cols;
            }

            _TransaccionSEG.Conexion.Close();

            return _Usuario;
        }
        /// <summary>
        /// Same flow as `Seg_Usuario_Login` but calls `LoginFAS` and takes the validation type as a
        /// plain `int`. A failed check returns null, and the connection is closed in both cases.
        /// </summary>
        public TRegSegUsuario Seg_Usuario_LoginFAS(Int32 pModulo_Id, string pLogin, string pPassword, int pTipoValidacion)
        {
            TRegSegUsuario _Usuario = null;
            TSegUsuario _Obj = new TSegUsuario(_TransaccionSEG.Conexion);
            _Obj.Cols.Login = pLogin;
            _Obj.Cols.Password = pPassword;
            _Obj.Cols.TipoValidacion = pTipoValidacion;

            if (_Obj.LoginFAS(pModulo_Id))
            {
                _Usuario = _Obj.Cols;
            }

            _TransaccionSEG.Conexion.Close();

            return _Usuario;
        }
        #endregion

        #region Menu
        /// <summary>
        /// Lists the menus of one module by building a `ParamFilter` with only `Modulo_Id` set.
        /// Errors are returned as a single record with `MsgError`.
        /// </summary>
        public List<TRegSegMenu> getMenu(string pConexion, int pModulo)
        {
            List<TRegSegMenu> oRet = new List<TRegSegMenu>();

            try
            {
                if (ValidarConexion(pConexion))
                {
                    _Menu = new TSegMenu(_TransaccionSEG.Conexion);
                    ParamFilter oParam = new ParamFilter();
                    oParam.Modulo_Id = pModulo;
                    
                    if (_Menu.Listar(oParam))
                    {
                        oRet = _Menu.ColsList;
                    }
                    else
                    {
                        TRegSegMenu _Reg = new TRegSegMenu();
                        _Reg.MsgError = _Menu.MsgError;
                        oRet.Add(_Reg);
                    }
                }
                else
                {
                    TRegSegMenu _Reg = new TRegSegMenu();
                    _Reg.MsgError = "Conexión inválida";
                    oRet.Add(_Reg);
                }

                _TransaccionSEG.Conexion.Close();
                return oRet;
            }
            catch (Exception err)
            {
                _TransaccionSEG.RollBack();
                TRegSegMenu _Reg = new TRegSegMenu();
                _Reg.MsgError = err.Message;
                oRet.Add(_Reg);
                Metodos.Save_Msg(this, err.Message, "getMenu0 ");
                return oRet;
            }
        }
        /// <summary>
        /// Builds the menu list a user sees for a module and role. It first reads the
        /// "Pais_Interfaz" general parameter and passes its value as the country code to
        /// `Listar_MenuXUsuario`. The result is sorted by `Menu_Id`. Invalid connections, query
        /// failures and exceptions each add a record with `MsgError`.
        /// </summary>
        public List<TRegSegMenu> Seg_Usuario_Generar_Menu(string pConexion, int pUsuarioId, int pRolId, int pModuloId)
        {
            List<TRegSegMenu> oRet = new List<TRegSegMenu>();

            try
            {
                if (ValidarConexion(pConexion))
                {
                    _Menu = new TSegMenu(_TransaccionSEG.Conexion);

                    /************ Obtener el Código de Pais para asignarlo en el SP de los Menus ******************/ 
                    string pCodigoPais = String.Empty;
                    // The parameter table is opened on the general-context connection
                    // `_Transaccion.Conexion`. Only the security connection is closed at the end
                    // of this method.
                    _ParamGrals = new WELVAVEX.Generales.TParamGenerales(_Transaccion.Conexion);
                    _ParamGrals.Cols.Parametro_Nombre = "Pais_Interfaz";
                    // A failed parameter lookup only adds an error record; the menu query still
                    // runs with whatever `Parametro_Valor` holds. If the menu query then succeeds,
                    // `oRet` is replaced and that error record is dropped, so it survives only
                    // when both lookups fail.
                    if (!_ParamGrals.ListKey())
                    {
                        TRegSegMenu _Reg = new TRegSegMenu();
                        _Reg.MsgError = _ParamGrals.MsgError;
                        oRet.Add(_Reg);
                    }
                    pCodigoPais = _ParamGrals.Cols.Parametro_Valor;

                    if (_Menu.Listar_MenuXUsuario(pModuloId, pUsuarioId, pRolId, pCodigoPais))
                    {
                        // `OrderBy` is a stable ascending sort. For example, menus with ids 5, 2
                        // and 9 come back as 2, 5, 9, and rows sharing an id keep their original
                        // relative order.
                        oRet = _Menu.ColsList.OrderBy(xa => xa.Menu_Id).ToList();
                    }
                    else
                    {
                        TRegSegMenu _Reg = new TRegSegMenu();
                        _Reg.MsgError = _Menu.MsgError;
                        oRet.Add(_Reg);
                    }
                }
                else
                {
                    TRegSegMenu _Reg = new TRegSegMenu();
                    _Reg.MsgError = "Conexión inválida";
                    oRet.Add(_Reg);
                }

                _TransaccionSEG.Conexion.Close();
                return oRet;

            }
            catch (Exception err)
            {
                _TransaccionSEG.RollBack();
                TRegSegMenu _Reg = new TRegSegMenu();
                _Reg.MsgError = err.Message;
                oRet.Add(_Reg);
                Metodos.Save_Msg(this, err.Message, "Seg_Usuario_Generar_Menu ");
                return oRet;
            }
        }
        /// <summary>
        /// Looks up the options a user holds for a named menu and option in a module, returning the
        /// `DataTable` produced by `ListKey_PickingWeb`. An invalid connection returns null. There
        /// is no try/catch here, so query exceptions propagate.
        /// </summary>
        public DataTable Seg_Menu_Opciones_PickingWeb(string pConexion, string pMenu_Nombre, string pOpcion_Nombre, int pModulo_Id, int pUsuario_Id)
        {
            DataTable oRet = null;

            if (ValidarConexion(pConexion))
            {
                TSegMenuOpcionesxUsuario _Opc = new TSegMenuOpcionesxUsuario(_TransaccionSEG.Conexion);
                oRet = _Opc.ListKey_PickingWeb(pMenu_Nombre, pOpcion_Nombre, pModulo_Id, pUsuario_Id);
            }

            _TransaccionSEG.Conexion.Close();

            return oRet;
        }
        #endregion

        #region MenuXPerfil
        /// <summary>
        /// Lists access profiles through `listPerfilAccesoN`, passing the profile id and an empty
        /// string. Failures produce one record with `MsgError`, and exceptions are also logged.
        /// </summary>
        public List<TRegSegPerfilAcceso> getMenuPerfilAcceso(string pConexion, int pModulo, int pPerfilAccesoID)
        {
            List<TRegSegPerfilAcceso> oRet = new List<TRegSegPerfilAcceso>();

            try
            {
                if (ValidarConexion(pConexion))
                {
                    _PerfilAcceso = new TSegPerfilAcceso(_TransaccionSEG.Conexion);
                    ParamFilter oParam = new ParamFilter();
                    oParam.Modulo_Id = pModulo;

                    if (_PerfilAcceso.listPerfilAccesoN(pPerfilAccesoID, String.Empty))
                    {
                        oRet = _PerfilAcceso.ColsList;
                    }
                    else
                    {
                        TRegSegPerfilAcceso _Reg = new TRegSegPerfilAcceso();
                        _Reg.MsgError = _PerfilAcceso.MsgError;
                        oRet.Add(_Reg);
                    }
                }
                else
                {
                    TRegSegPerfilAcceso _Reg = new TRegSegPerfilAcceso();
                    _Reg.MsgError = "Conexión inválida";
                    oRet.Add(_Reg);
                }

                _TransaccionSEG.Conexion.Close();
                return oRet;
            }
            catch (Exception err)
            {
                _TransaccionSEG.RollBack();
                TRegSegPerfilAcceso _Reg = new TRegSegPerfilAcceso();
                _Reg.MsgError = err.Message;
                oRet.Add(_Reg);
                Metodos.Save_Msg(this, err.Message, "getMenuPerfilAcceso ");
                return oRet;
            }
        }
        /// <summary>
        /// Pass-through to the table object with no connection check, no error trapping and no
        /// close. Exceptions from `getMenuXPerfil` reach the caller unchanged.
        /// </summary>
        public List<TRegSegMenuXPerfil> getMenuXPerfil(TRegSegMenuXPerfil pReg)
        {
            TSegMenuXPerfil _Ope = new TSegMenuXPerfil(_TransaccionSEG.Conexion);
            return _Ope.getMenuXPerfil(pReg);
        }
        /// <summary>
        /// Inserts one menu–profile link directly. It runs inside a transaction only if the caller
        /// has already begun one on `_TransaccionSEG`.
        /// </summary>
        public bool insertMenuXPerfil(TRegSegMenuXPerfil pReg)
        {
            _MenuXPerfil = new TSegMenuXPerfil(_TransaccionSEG.Conexion);
            return _MenuXPerfil.insertMenuXPerfil(pReg);
        }
        /// <summary>
        /// Deletes menu–profile links matching the given record directly, without a transaction of
        /// its own.
        /// </summary>
        public bool deleteMenuXPerfil(TRegSegMenuXPerfil pReg)
        {
            _MenuXPerfil = new TSegMenuXPerfil(_TransaccionSEG.Conexion);
            return _MenuXPerfil.deleteMenuXPerfil(pReg);
        }
        /// <summary>
        /// Replaces a profile's menu links as one unit: delete, then insert each item, all in one
        /// transaction. Any false result rolls back and returns false; an exception rolls back and
        /// is rethrown. The list must hold at least one item, because the delete criteria come from
        /// `pListReg[0]`; an empty list raises an out-of-range exception that is rolled back and
        /// rethrown.
        /// </summary>
        public bool storeListMenuXPerfil(List<TRegSegMenuXPerfil> pListReg)
        {
            try
            {
                _TransaccionSEG.BeginTransaction();

                bool result = true;
                // The delete record carries only the module and profile taken from the first item.
                // Items in the list with a different module or profile are still inserted, but
                // their existing links are not deleted first.
                TRegSegMenuXPerfil oReg = new TRegSegMenuXPerfil();
                oReg.ModuloID = pListReg[0].ModuloID;
                oReg.PerfilAccesoID = pListReg[0].PerfilAccesoID;

                _MenuXPerfil = new TSegMenuXPerfil(_TransaccionSEG.Conexion);
                result = _MenuXPerfil.deleteMenuXPerfil(oReg);
                if (!result)
                {
                    _TransaccionSEG.RollBack();
                    return false;
                }
                // Inserts use the same `_MenuXPerfil` object that ran the delete, so every step
                // runs on the connection holding the open transaction.
                foreach (TRegSegMenuXPerfil reg in pListReg)
                {
                    result = _MenuXPerfil.insertMenuXPerfil(reg);
                    if (!result)
                    {
                        _TransaccionSEG.RollBack();
                        return false;
                    }
                }
                _TransaccionSEG.Commit();
                return true;
            }
            catch (Exception err)
            {
                _TransaccionSEG.RollBack();
                throw err;
            }
        }
        #endregion

        #region MenuOpciones
        /// <summary>
        /// Pass-through that lists menu options matching the given record. It has no connection
        /// check or error trapping.
        /// </summary>
        public List<TRegSegMenuOpciones> getMenuOpciones(TRegSegMenuOpciones pReg)
        {
            _MenuOpciones = new TSegMenuOpciones(_TransaccionSEG.Conexion);
            return _MenuOpciones.getMenuOpciones(pReg);
        }
        /// <summary>
        /// Returns the menu options of a module that are tied to an access profile, straight from
        /// the table object.
        /// </summary>
        public List<TRegSegMenuOpciones> getMenuOpcionesPerfilAcceso(int pModulo, int pPerfilAccesoID)
        {
            _MenuOpciones = new TSegMenuOpciones(_TransaccionSEG.Conexion);
            return _MenuOpciones.getMenuOpcionesPerfilAcceso(pModulo, pPerfilAccesoID);
        }
        /// <summary>
        /// Reads one menu option by module, menu and option id. The `int` arguments are cast to
        /// `short`; in the default unchecked context a value outside −32768..32767 wraps, for
        /// example 40000 becomes −25536. Unlike the earlier lookups, a `ListKey` failure copies the
        /// table object's `MsgError` into the returned empty record.
        /// </summary>
        public TRegSegMenuOpciones Seg_Menu_Opciones_ListKey(string pConexion, int pModulo, int pMenu_Id, int pOpcion_Id)
        {
            TRegSegMenuOpciones oRet = new TRegSegMenuOpciones();

            try
            {
                if (ValidarConexion(pConexion))
                {
                    _MenuOpciones = new TSegMenuOpciones(_TransaccionSEG.Conexion);
                    ParamFilter oParam = new ParamFilter();

                    _MenuOpciones.Cols.Modulo_Id = (short)pModulo;
                    _MenuOpciones.Cols.Menu_Id = (short)pMenu_Id;
                    _MenuOpciones.Cols.Opcion_Id = (short)pOpcion_Id;

                    if (_MenuOpciones.ListKey())
                    {
                        oRet = _MenuOpciones.Cols;
                    }
                    else
                    {
                        oRet.MsgError = _MenuOpciones.MsgError;
                    }
                }
                else
                {
                    oRet.MsgError = "Conexión inválida";
                }

                _TransaccionSEG.Conexion.Close();
                return oRet;
            }
            catch (Exception err)
            {
                _TransaccionSEG.RollBack();
                oRet.MsgError = err.Message;
                Metodos.Save_Msg(this, err.Message, "Seg_Menu_Opciones_ListKey ");
                return oRet;
            }
        }
        /// <summary>
        /// Same as `Seg_Menu_Opciones_ListKey` but matches on the option name within the module and
        /// menu, using `ListKeyOpcionNombre`. A failure copies the table object's message into the
        /// returned record.
        /// </summary>
        public TRegSegMenuOpciones Seg_Menu_Opciones_ListKeyOpcionNombre(string pConexion, int pModulo, int pMenu_Id, string pOpcion_Nombre)
        {
            TRegSegMenuOpciones oRet = new TRegSegMenuOpciones();

            try
            {
                if (ValidarConexion(pConexion))
                {
                    _MenuOpciones = new TSegMenuOpciones(_TransaccionSEG.Conexion);
                    ParamFilter oParam = new ParamFilter();

                    _MenuOpciones.Cols.Modulo_Id = (short)pModulo;
                    _MenuOpciones.Cols.Menu_Id = (short)pMenu_Id;
                    _MenuOpciones.Cols.Opcion_Nombre = pOpcion_Nombre;

                    if (_MenuOpciones.ListKeyOpcionNombre())
                    {
                        oRet = _MenuOpciones.Cols;
                    }
                    else
                    {
                        oRet.MsgError = _MenuOpciones.MsgError;
                    }
                }
                else
                {
                    oRet.MsgError = "Conexión inválida";
                }

                _TransaccionSEG.Conexion.Close();
                return oRet;
            }
            catch (Exception err)
            {
                _TransaccionSEG.RollBack();
                oRet.MsgError = err.Message;
                Metodos.Save_Msg(this, err.Message, "Seg_Menu_Opciones_ListKey ");
                return oRet;
            }
        }
        /// <summary>
        /// Pass-through listing of option–profile links matching the given record.
        /// </summary>
        public List<TRegSegMenuOpcionesXPerfil> getMenuOpcionesXPerfil(TRegSegMenuOpcionesXPerfil pReg)
        {
            _MenuOpcionesXPerfil = new TSegMenuOpcionesXPerfil(_TransaccionSEG.Conexion);
            return _MenuOpcionesXPerfil.getMenuOpcionesXPerfil(pReg);
        }
        /// <summary>
        /// Inserts one option–profile link without its own transaction.
        /// </summary>
        public bool insertMenuOpcionesXPerfil(TRegSegMenuOpcionesXPerfil pReg)
        {
            _MenuOpcionesXPerfil = new TSegMenuOpcionesXPerfil(_TransaccionSEG.Conexion);
            return _MenuOpcionesXPerfil.insertMenuOpcionesXPerfil(pReg);
        }
        /// <summary>
        /// Deletes option–profile links matching the record without its own transaction.
        /// </summary>
        public bool deleteMenuOpcionesXPerfil(TRegSegMenuOpcionesXPerfil pReg)
        {
            _MenuOpcionesXPerfil = new TSegMenuOpcionesXPerfil(_TransaccionSEG.Conexion);
            return _MenuOpcionesXPerfil.deleteMenuOpcionesXPerfil(pReg);
        }
        /// <summary>
        /// Replaces a profile's option links in one transaction, following the same order as
        /// `storeListMenuXPerfil`. First every link for the module and profile of the first item is
        /// deleted, then each item is inserted. The list must not be empty, since `pListReg[0]`
        /// supplies the delete criteria.
        /// </summary>
        public bool storeListMenuOpcionesXPerfil(List<TRegSegMenuOpcionesXPerfil> pListReg)
        {
            try
            {
                _TransaccionSEG.BeginTransaction();

                bool result = true;
                TRegSegMenuOpcionesXPerfil oReg = new TRegSegMenuOpcionesXPerfil();
                oReg.ModuloID = pListReg[0].ModuloID;
                oReg.PerfilAccesoID = pListReg[0].PerfilAccesoID;

                _MenuOpcionesXPerfil = new TSegMenuOpcionesXPerfil(_TransaccionSEG.Conexion);
                result = _MenuOpcionesXPerfil.deleteMenuOpcionesXPerfil(oReg);
                if (!result)
                {
                    _TransaccionSEG.RollBack();
                    return false;
                }
                foreach (TRegSegMenuOpcionesXPerfil reg in pListReg)
                {
                    result = _MenuOpcionesXPerfil.insertMenuOpcionesXPerfil(reg);
                    if (!result)
                    {
                        _TransaccionSEG.RollBack();
                        return false;
                    }
                }
                _TransaccionSEG.Commit();
                return true;
            }
            catch (Exception err)
            {
                _TransaccionSEG.RollBack();
                throw err;
            }
        }
        #endregion

        #region Seg_Usuario
        /// <summary>
        /// Inserts a user without a transaction or a try/catch, so exceptions propagate. Success
        /// returns "ID:" followed by the new `ID`, for example "ID:15". An invalid connection
        /// returns "Conexion invalid!", which differs from the "Conexión inválida" text used
        /// elsewhere, so callers matching on text must handle both.
        /// </summary>
        public string Seg_Usuario_Insert(string pConexion, int pModulo_Id, TRegSegUsuario pDatos)
        {
            string _Result = "";
            if (ValidarConexion(pConexion))
            {
                TSegUsuario _Usuario = new TSegUsuario(_TransaccionSEG.Conexion);
                _Usuario.Cols = pDatos;

                if (!_Usuario.Insert())
                {
                    _Result = _Usuario.MsgError;
                }
                else
                {
                    _Result = "ID:" + _Usuario.Cols.ID.ToString();
                }
            }
            else
            {
                _Result = "Conexion invalid!";
            }

            _TransaccionSEG.Conexion.Close();

            return _Result;
        }
        /// <summary>
        /// Overload of `Seg_Usuario_Login` taking the validation type as an `int`. A call passing
        /// an `ESegTipoValidacion` value binds to the enum overload, and one passing an `int` binds
        /// here. Both return null when `Login` fails.
        /// </summary>
        public TRegSegUsuario Seg_Usuario_Login(int pModulo_Id, string pLogin, string pPassword, int pTipoValidacion)
        {
            TRegSegUsuario _Usuario = null;
            TSegUsuario _Obj = new TSegUsuario(_TransaccionSEG.Conexion);
            _Obj.Cols.Login = pLogin;
            _Obj.Cols.Password = pPassword;
            _Obj.Cols.TipoValidacion = pTipoValidacion;

            if (_Obj.Login(pModulo_Id))
            {
                _Usuario = _Obj.Cols;
            }

            _TransaccionSEG.Conexion.Close();

            return _Usuario;
        }
        /// <summary>
        /// Checks a user's rights to an option using the login, password and validation type
        /// carried in the log record, then calls `Validar_OpcionFAS` with the whole record. On
        /// failure the returned record holds the `MsgError` found in `_Obj.Cols`. An invalid
        /// connection returns an empty record with no message.
        /// </summary>
        public TRegSegUsuario Seg_Usuario_Validar_Opcion(string pConexion, TRegSegBitacoraValidacionOpcion pOpcion)
        {
            TRegSegUsuario oRet = new TRegSegUsuario();

            if (ValidarConexion(pConexion))
            {
                TSegUsuario _Obj = new TSegUsuario(_TransaccionSEG.Conexion);
                _Obj.Cols.Login = pOpcion.Usuario_Login;
                _Obj.Cols.Password = pOpcion.Usuario_Pass;
                _Obj.Cols.TipoValidacion = pOpcion.Tipo_Validacion;
                if (_Obj.Validar_OpcionFAS(pOpcion))
                {
                    oRet = _Obj.Cols;
                }
                else
                {
                    oRet.MsgError = _Obj.Cols.MsgError;
                }
            }

            _TransaccionSEG.Conexion.Close();

            return oRet;
        }
        /// <summary>
        /// Changes the password after the current one has been checked by Cambiar_PasswordFAS. An
        /// empty string means success. An invalid connection returns "Conexión inválida".
        /// </summary>
        public string Seg_Usuario_Cambiar_Password(string pConexion, string pLogin, string pPassword, string pNuevoPassword)
        {
            string _Result = "";

            if (ValidarConexion(pConexion))
            {
                // Only the login and the current password are placed in `Cols`; the new password
                // travels as the argument to `Cambiar_PasswordFAS`.
                TSegUsuario _Obj = new TSegUsuario(_TransaccionSEG.Conexion);
                _Obj.Cols.Login = pLogin;
                _Obj.Cols.Password = pPassword;
                if (!_Obj.Cambiar_PasswordFAS(pNuevoPassword))
                {
                    _Result = _Obj.MsgError;
                }
            }
            else
            {
                _Result = "Conexión inválida";
            }

            _TransaccionSEG.Conexion.Close();

            return _Result;
        }
        /// <summary>
        /// Builds a user's menu as a `DataSet` through `Genera_Menu_Usuario`, passing module, role
        /// and user in that order. It returns the table object's `_Data` on success and null
        /// otherwise. No connection string is validated.
        /// </summary>
        public DataSet Seg_Usuario_Generar_Menu_LIC(int pUsuarioId, int pRolId, int pModuloId)
        {
            DataSet oRet = null;

            TSegUsuario _Usu = new TSegUsuario(_TransaccionSEG.Conexion);
            if (_Usu.Genera_Menu_Usuario(pModuloId, pRolId, pUsuarioId))
            {
                oRet = _Usu._Data;
            }
            _TransaccionSEG.Conexion.Close();

            return oRet;
        }
        /// <summary>
        /// Sets or clears one option for a user through `Actualizar_Menu_Opciones_x_Usuario`,
        /// passing `pWasChecked` straight through. The `finally` block closes the connection on
        /// every path, including exceptions, which are returned as their message. An invalid
        /// connection returns "Su Conexión es invalida.", a different text from other methods.
        /// </summary>
        public string Seg_Actualizar_Menu_Opciones_x_Usuario(string pConexion, int pModuloId, int pMenuID, int pOpcionID, int pUsuarioID, bool pWasChecked)
        {
            try
            {
                TSegMenuOpcionesxUsuario _Seg = new TSegMenuOpcionesxUsuario(_TransaccionSEG.Conexion);
                string _Result = "";
                if (ValidarConexion(pConexion))
                {
                    if (!_Seg.Actualizar_Menu_Opciones_x_Usuario(pModuloId, pMenuID, pOpcionID, pUsuarioID, pWasChecked))
                    {
                        _Result = _Seg.MsgError;
                    }
                }
                else
                {
                    _Result = "Su Conexión es invalida.";
                }

                return _Result;
            }
            catch (System.Exception err)
            {
                return err.Message;
            }
            finally
            {
                _TransaccionSEG.Conexion.Close();
            }
        }
        /// <summary>
        /// Returns the option rows of a menu for a user from the table object's `Lista`. An invalid
        /// connection or any exception yields the empty list created at the start. The exception is
        /// not logged and no message reaches the caller.
        /// </summary>
        public List<TRegSegMenuOpcionesxUsuario> Seg_Lista_Menu_Opciones_Usuario(string pConexion, int pUsuarioID, int pMenuId)
        {
            List<TRegSegMenuOpcionesxUsuario> oRet = new List<TRegSegMenuOpcionesxUsuario>();
            TSegMenuOpcionesxUsuario _Menu_Opc = new TSegMenuOpcionesxUsuario(_TransaccionSEG.Conexion);

            try
            {
                if (ValidarConexion(pConexion))
                {
                    oRet = _Menu_Opc.Lista(pUsuarioID, pMenuId);
                    return oRet;
                }
                return oRet;
            }
            catch (System.Exception)
            {
                _TransaccionSEG.Conexion.Close();
                return oRet;
            }
        }

        /// <summary>
        /// Returns the menus with their permissions for a module, role and user as a `DataSet`. A
        /// query failure is turned into an error `DataSet` by `GenereDSError`. An invalid
        /// connection returns null without closing the connection.
        /// </summary>
        public DataSet Seg_Menu_List_ConPermisos_x_Usuario(string pConexion, int pModulo_Id, int pRol_Id, int pUsuario_Id)
        {
            DataSet oRet = null;

            if (ValidarConexion(pConexion))
            {
                TSegMenu _Obj = new TSegMenu(_TransaccionSEG.Conexion);
                if (_Obj.Listar_ConPermisos_x_Usuario(pModulo_Id, pRol_Id, pUsuario_Id))
                {
                    oRet = _Obj._Data;
                }
                else
                {
                    oRet = GenereDSError(_Obj.MsgError);
                }

                _TransaccionSEG.Conexion.Close();
            }

            return oRet;
        }
        /// <summary>
        /// Returns the permissions of a named menu for a user as a `DataTable`. An invalid
        /// connection returns null.
        /// </summary>
        public DataTable Seg_Menu_List_ConPermisos_x_Nombre(string pConexion, int pModulo_Id, string pMenu_Nombre, Int32 pUsuario_Id)
        {
            DataTable oRet = null;

            if (ValidarConexion(pConexion))
            {
                TSegMenu _Obj = new TSegMenu(_TransaccionSEG.Conexion);
                oRet = _Obj.List_ConPermisos_x_Nombre(pModulo_Id, pMenu_Nombre, pUsuario_Id);
                _TransaccionSEG.Conexion.Close();
            }

            return oRet;
        }
        /// <summary>
        /// Applies a list of menu–user settings through `Actualizar_Menu_Usuario`. Every outcome is
        /// reduced to a bool: an invalid connection, a failed update and an exception all give
        /// false, and no error text is passed back.
        /// </summary>
        public bool Seg_Actualizar_Menu_Usuario(string pConexion, List<TRegSegMenuxUsuario> dt)
        {
            try
            {
                TSegMenuxUsuario _Obj = new TSegMenuxUsuario(_TransaccionSEG.Conexion);

                if (ValidarConexion(pConexion))
                {
                    if (_Obj.Actualizar_Menu_Usuario(dt))
                    {
                        return true;
                    }
                    else
                        return false;
                }
                else
                    return false;
            }
            catch (System.Exception)
            {
                return false;
            }
        }

        /// <summary>
        /// Filtered listing of menu options. A failure yields a one-item list whose `MsgError`
        /// carries the text, and exceptions are also logged.
        /// </summary>
        public List<TRegSegMenuOpciones> Seg_Menu_Opciones_List(string pConexion, ParamFilter pParam)
        {
            List<TRegSegMenuOpciones> oRet = new List<TRegSegMenuOpciones>();

            try
            {
                if (ValidarConexion(pConexion))
                {
                    _MenuOpciones = new TSegMenuOpciones(_TransaccionSEG.Conexion);
                    if (_MenuOpciones.Listar(pParam))
                    {
                        oRet = _MenuOpciones.ColsList;
                    }
                    else
                    {
                        TRegSegMenuOpciones _Reg = new TRegSegMenuOpciones();
                        _Reg.MsgError = _MenuOpciones.MsgError;
                        oRet.Add(_Reg);
                    }
                }
                else
                {
                    TRegSegMenuOpciones _Reg = new TRegSegMenuOpciones();
                    _Reg.MsgError = "Conexión inválida";
                    oRet.Add(_Reg);
                }

                _TransaccionSEG.Conexion.Close();
                return oRet;
            }
            catch (Exception err)
            {
                _TransaccionSEG.RollBack();
                TRegSegMenuOpciones _Reg = new TRegSegMenuOpciones();
                _Reg.MsgError = err.Message;
                oRet.Add(_Reg);
                Metodos.Save_Msg(this, err.Message, "Seg_Menu_Opciones_List");
                return oRet;
            }
        }

        /// <summary>
        /// Reads one menu by module and menu id, cast to `short` with the same wrap-around as
        /// `Seg_Menu_Opciones_ListKey`. A `ListKey` failure returns an empty record carrying the
        /// table object's `MsgError`.
        /// </summary>
        public WELVAVEX.AccesoTablas.TRegSegMenu Seg_Menu_ListKey(string pConexion, int pModulo_Id, int pMenu_Id)
        {
            WELVAVEX.AccesoTablas.TRegSegMenu oRet = new WELVAVEX.AccesoTablas.TRegSegMenu();

            try
            {
                if (ValidarConexion(pConexion))
                {
                    _Menu = new TSegMenu(_TransaccionSEG.Conexion);

                    _Menu.Cols.Modulo_Id = (short)pModulo_Id;
                    _Menu.Cols.Menu_Id = (short)pMenu_Id;

                    if (_Menu.ListKey())
                    {
                        oRet = _Menu.Cols;
                    }
                    else
                    {
                        oRet.MsgError = _Menu.MsgError;
                    }
                }
                else
                {
                    oRet.MsgError = "Conexión inválida";
                }

                _TransaccionSEG.Conexion.Close();
                return oRet;
            }
            catch (Exception err)
            {
                _TransaccionSEG.RollBack();
                oRet.MsgError = err.Message;
                Metodos.Save_Msg(this, err.Message, "Seg_Menu_ListKey");
                return oRet;
            }
        }

        /// <summary>
        /// Reads one menu by module and menu name using `ListKeyNombre`. Error reporting matches
        /// `Seg_Menu_ListKey`.
        /// </summary>
        public WELVAVEX.AccesoTablas.TRegSegMenu Seg_Menu_ListKeyNombre(string pConexion, int pModulo_Id, string pMenu_Nombre)
        {
            WELVAVEX.AccesoTablas.TRegSegMenu oRet = new WELVAVEX.AccesoTablas.TRegSegMenu();

            try
            {
                if (ValidarConexion(pConexion))
                {
                    _Menu = new TSegMenu(_TransaccionSEG.Conexion);

                    _Menu.Cols.Modulo_Id = (short)pModulo_Id;
                    _Menu.Cols.Menu_Nombre = pMenu_Nombre;

                    if (_Menu.ListKeyNombre())
                    {
                        oRet = _Menu.Cols;
                    }
                    else
                    {
                        oRet.MsgError = _Menu.MsgError;
                    }
                }
                else
                {
                    oRet.MsgError = "Conexión inválida";
                }

                _TransaccionSEG.Conexion.Close();
                return oRet;
            }
            catch (Exception err)
            {
                _TransaccionSEG.RollBack();
                oRet.MsgError = err.Message;
                Metodos.Save_Msg(this, err.Message, "Seg_Menu_ListKeyNombre");
                return oRet;
            }
        }
        /// <summary>
        /// Lists a user's menus for a module, sorted by `Menu_Id`. It calls `Listar_MenuXUsuario`
        /// with −1 where `Seg_Usuario_Generar_Menu` passes the role id, and with no country code.
        /// </summary>
        public List<WELVAVEX.AccesoTablas.TRegSegMenu> Seg_Lista_Menu_X_Usuario(string pConexion, int pModuloId, int pUsuarioId)
        {
            List<WELVAVEX.AccesoTablas.TRegSegMenu> oRet = new List<WELVAVEX.AccesoTablas.TRegSegMenu>();

            try
            {
                if (ValidarConexion(pConexion))
                {
                    _Menu = new TSegMenu(_TransaccionSEG.Conexion);

                    if (_Menu.Listar_MenuXUsuario(pModuloId, pUsuarioId, -1))
                    {
                        oRet = _Menu.ColsList.OrderBy(xa => xa.Menu_Id).ToList();
                    }
                    else
                    {
                        WELVAVEX.AccesoTablas.TRegSegMenu _Reg = new WELVAVEX.AccesoTablas.TRegSegMenu();
                        _Reg.MsgError = _Menu.MsgError;
                        oRet.Add(_Reg);
                    }
                }
                else
                {
                    WELVAVEX.AccesoTablas.TRegSegMenu _Reg = new WELVAVEX.AccesoTablas.TRegSegMenu();
                    _Reg.MsgError = "Conexión inválida";
                    oRet.Add(_Reg);
                }

                _TransaccionSEG.Conexion.Close();
                return oRet;

            }
            catch (Exception err)
            {
                _TransaccionSEG.RollBack();
                WELVAVEX.AccesoTablas.TRegSegMenu _Reg = new WELVAVEX.AccesoTablas.TRegSegMenu();
                _Reg.MsgError = err.Message;
                oRet.Add(_Reg);
                Metodos.Save_Msg(this, err.Message, "Seg_Lista_Menu_X_Usuario ");
                return oRet;
            }
        }
        #endregion

        #region Modulo
        /// <summary>
        /// Pass-through listing of modules matching the given record, without connection check or
        /// error trapping.
        /// </summary>
        public List<TRegSegModulo> getModulo(TRegSegModulo pReg)
        {
            _Modulo = new TSegModulo(_TransaccionSEG.Conexion);
            return _Modulo.getModulo(pReg);
        }
        /// <summary>
        /// Filtered listing of modules. Errors come back as one record with `MsgError`, and
        /// exceptions are also logged.
        /// </summary>
        public List<TRegSegModulo> Modulo_Listar(string pConexion, ParamFilter pParam)
        {
            List<TRegSegModulo> oRet = new List<TRegSegModulo>();

            try
            {
                if (ValidarConexion(pConexion))
                {
                    _Modulo = new TSegModulo(_TransaccionSEG.Conexion);
                    if (_Modulo.Listar(pParam))
                    {
                        oRet = _Modulo.ColsList;
                    }
                    else
                    {
                        TRegSegModulo _Reg = new TRegSegModulo();
                        _Reg.MsgError = _Modulo.MsgError;
                        oRet.Add(_Reg);
                    }
                }
                else
                {
                    TRegSegModulo _Reg = new TRegSegModulo();
                    _Reg.MsgError = "Conexión inválida";
                    oRet.Add(_Reg);
                }

                _TransaccionSEG.Conexion.Close();
                return oRet;
            }
            catch (Exception err)
            {
                _TransaccionSEG.RollBack();
                TRegSegModulo _Reg = new TRegSegModulo();
                _Reg.MsgError = err.Message;
                oRet.Add(_Reg);
                Metodos.Save_Msg(this, err.Message, "Modulo_Listar ");
                return oRet;
            }
        }
        #endregion

        #region PerfilAcceso
        /// <summary>
        /// Returns the first profile that `listPerfilAcceso` yields for the id, or null when the
        /// list is empty, through `FirstOrDefault`.
        /// </summary>
        public TRegSegPerfilAcceso getPerfilAcceso(int pId)
        {
            _PerfilAcceso = new TSegPerfilAcceso(_TransaccionSEG.Conexion);
            List<TRegSegPerfilAcceso> lista = _PerfilAcceso.listPerfilAcceso(pId, "");
            return lista.FirstOrDefault();
        }
        /// <summary>
        /// Calls the same table method as `getPerfilAcceso`, passing 0 and an empty string, and
        /// returns the whole list.
        /// </summary>
        public List<TRegSegPerfilAcceso> listPerfilAcceso()
        {
            _PerfilAcceso = new TSegPerfilAcceso(_TransaccionSEG.Conexion);
            return _PerfilAcceso.listPerfilAcceso(0, "");
        }
        /// <summary>
        /// Inserts a profile only when `existeValidar(0, description)` returns true. Otherwise it
        /// throws an exception whose message is the key "MenDescripcionIgual", which callers can
        /// use to choose a message. No transaction is opened here.
        /// </summary>
        public bool insertPerfilAcceso(string pDescripcion, bool pActivo, int pUsuario_Crea)
        {
            _PerfilAcceso = new TSegPerfilAcceso(_TransaccionSEG.Conexion);
            if (_PerfilAcceso.existeValidar(0, pDescripcion))
            {
                return _PerfilAcceso.insertPerfilAcceso(pDescripcion, pActivo, pUsuario_Crea);
            }
            else
            {
                throw new Exception("MenDescripcionIgual");
            }
        }
        /// <summary>
        /// Updates a profile when `existeValidar` accepts the id and description. Otherwise it
        /// throws with the key "MenDescripcionIgual".
        /// </summary>
        public bool updatePerfilAcceso(int pId, string pDescripcion, bool pActivo, int pUsuario_Modifica)
        {
            _PerfilAcceso = new TSegPerfilAcceso(_TransaccionSEG.Conexion);
            if (_PerfilAcceso.existeValidar(pId, pDescripcion))
            {
                return _PerfilAcceso.updatePerfilAcceso(pId, pDescripcion, pActivo, pUsuario_Modifica);
            }
            else
            {
                throw new Exception("MenDescripcionIgual");
            }
        }
        /// <summary>
        /// Deletes a profile only if `deleteValidar` returns true. Otherwise it throws with the key
        /// "MenDeleteInvalido".
        /// </summary>
        public bool deletePerfilAcceso(int pId, int pUsuario_Modifica)
        {
            _PerfilAcceso = new TSegPerfilAcceso(_TransaccionSEG.Conexion);
            if (_PerfilAcceso.deleteValidar(pId))
            {
                return _PerfilAcceso.deletePerfilAcceso(pId, pUsuario_Modifica);
            }
            else
            {
                throw new Exception("MenDeleteInvalido");
            }
        }
        /// <summary>
        /// Creates a profile together with its menu links and option links in one transaction,
        /// after checking the description with `existeValidar`. Any failed step rolls back and
        /// throws. The catch rolls back again and rethrows only the message text. It returns true
        /// once every step has succeeded and the commit is done.
        /// </summary>
        public bool insertPerfilAcceso(TRegSegPerfilAcceso pPerfilAcceso, List<TRegSegMenuXPerfil> plistaMenuXPerfil, List<TRegSegMenuOpcionesXPerfil> plistaMenuOpcionesXPerfil)
        {
            _PerfilAcceso = new TSegPerfilAcceso(_TransaccionSEG.Conexion);
            _MenuXPerfil = new TSegMenuXPerfil(_TransaccionSEG.Conexion);
            if (_PerfilAcceso.existeValidar(0, pPerfilAcceso.Descripcion))
            {
                _TransaccionSEG.BeginTransaction();
                bool result = false;
                try
                {
                    TManagerTable _Tabla = new TManagerTable(_TransaccionSEG.Conexion);
                    // The next identity value of `Seg_PerfilAcceso` is read before the insert. It
                    // is then written as `PerfilAccesoID` into every menu and option link, so the
                    // links point at that number.
                    int _ConsecUsuario = _Tabla.GetNext_Identity("Seg_PerfilAcceso", "PerfilAcceso_ID");
                    if (_PerfilAcceso.insertPerfilAcceso(pPerfilAcceso.Descripcion, pPerfilAcceso.Activo, pPerfilAcceso.UsuarioCrea))
                    {
                        result = true;
                    }
                    else
                    {
                        _TransaccionSEG.RollBack();
                        throw new Exception(_MsgError);
                    }
                    _Menu = new TSegMenu(_TransaccionSEG.Conexion);
                    foreach (TRegSegMenuXPerfil regMenu in plistaMenuXPerfil)
                    {
                        // Assigning `PerfilAccesoID` changes the caller's own list items, because
                        // the loop walks the caller's objects. After the call they hold the new
                        // profile's id.
                        regMenu.PerfilAccesoID = _ConsecUsuario;
                        if (_MenuXPerfil.insertMenuXPerfil(regMenu))
                        {
                            result = true;
                        }
                        else
                        {
                            _TransaccionSEG.RollBack();
                            throw new Exception(_Menu.MsgError);
                        }
                    }
                    _MenuOpciones = new TSegMenuOpciones(_TransaccionSEG.Conexion);
                    foreach (TRegSegMenuOpcionesXPerfil regMenu in plistaMenuOpcionesXPerfil)
                    {
                        regMenu.PerfilAccesoID = _ConsecUsuario;
                        // Option links are written through
                        // `TSegMenuOpciones.insertMenuOpcionesXPerfil`, which takes module, menu,
                        // option and profile ids as four separate arguments.
                        if (_MenuOpciones.insertMenuOpcionesXPerfil(regMenu.ModuloID, regMenu.MenuID, regMenu.OpcionID, regMenu.PerfilAccesoID))
                        {
                            result = true;
                        }
                        else
                        {
                            _TransaccionSEG.RollBack();
                            throw new Exception(_MenuOpciones.MsgError);
                        }
                    }
                    _TransaccionSEG.Commit();
                }
                catch (Exception err)
                {
                    _TransaccionSEG.RollBack();
                    throw new Exception(err.Message);
                }
                return result;
            }
            else
            {
                throw new Exception("MenDescripcionIgual");
            }
        }
        /// <summary>
        /// Updates a profile and then rebuilds its menu and option links inside one transaction,
        /// after `existeValidar` has checked the id and description. A rejected description throws
        /// "MenDescripcionIgual". A failure inside rolls back and rethrows the message text.
        /// </summary>
        public bool updatePerfilAcceso(TRegSegPerfilAcceso pPerfilAcceso, List<TRegSegMenuXPerfil> plistaMenuXPerfil, List<TRegSegMenuOpcionesXPerfil> plistaMenuOpcionesXPerfil)
        {
            _PerfilAcceso = new TSegPerfilAcceso(_TransaccionSEG.Conexion);
            if (_PerfilAcceso.existeValidar(pPerfilAcceso.ID, pPerfilAcceso.Descripcion))
            {
                _TransaccionSEG.BeginTransaction();
                bool result = false;
                try
                {
                    if (_PerfilAcceso.updatePerfilAcceso(pPerfilAcceso.ID, pPerfilAcceso.Descripcion, pPerfilAcceso.Activo, pPerfilAcceso.UsuarioCrea))
                    {
                        result = true;
                    }
                    else
                    {
                        _TransaccionSEG.RollBack();
                        throw new Exception(_MsgError);
                    }
                    _MenuXPerfil = new TSegMenuXPerfil(_TransaccionSEG.Conexion);
                    TRegSegMenuXPerfil regD = new TRegSegMenuXPerfil();
                    // The delete record carries module 0, menu 0 and the profile id. The same
                    // `regD` object is then reused for every insert, overwriting its module and
                    // menu on each pass, so each insert sends the current item's ids.
                    regD.ModuloID = 0;
                    regD.MenuID = 0;
                    regD.PerfilAccesoID = pPerfilAcceso.ID;
                    _MenuXPerfil.deleteMenuXPerfil(regD);
                    foreach (TRegSegMenuXPerfil regMenu in plistaMenuXPerfil)
                    {
                        regMenu.PerfilAccesoID = pPerfilAcceso.ID;
                        regD.ModuloID = regMenu.ModuloID;
                        regD.MenuID = regMenu.MenuID;
                        regD.PerfilAccesoID = pPerfilAcceso.ID;
                        if (_MenuXPerfil.insertMenuXPerfil(regD))
                        {
                            result = true;
                        }
                        else
                        {
                            _TransaccionSEG.RollBack();
                            throw new Exception(_Menu.MsgError);
                        }
                    }
                    _MenuOpciones = new TSegMenuOpciones(_TransaccionSEG.Conexion);
                    // Existing option links of the profile are deleted with zeros for module, menu
                    // and option, together with the profile id and the modifying user. The updated
                    // links are inserted afterwards.
                    _MenuOpciones.deleteMenuOpcionesXPerfil(0, 0, 0, pPerfilAcceso.ID, pPerfilAcceso.UsuarioModifica);
                    foreach (TRegSegMenuOpcionesXPerfil regMenu in plistaMenuOpcionesXPerfil)
                    {
                        regMenu.PerfilAccesoID = pPerfilAcceso.ID;
                        if (_MenuOpciones.insertMenuOpcionesXPerfil(regMenu.ModuloID, regMenu.MenuID, regMenu.OpcionID, regMenu.PerfilAccesoID))
                        {
                            result = true;
                        }
                        else
                        {
                            _TransaccionSEG.RollBack();
                            throw new Exception(_MenuOpciones.MsgError);
                        }
                    }
                    _TransaccionSEG.Commit();
                }
                catch (Exception err)
                {
                    _TransaccionSEG.RollBack();
                    throw new Exception(err.Message);
                }
                return result;
            }
            else
            {
                throw new Exception("MenDescripcionIgual");
            }
        }
        #endregion

        #region Usuario
        public TRegSegUsuario getUsuario(int pId)
        {
            _Usuario = new TSegUsuario(_TransaccionSEG.Conexion);
            WELVAVEX.AccesoTablas.TRegSegUsuario reg = null;
            return reg;
        }
        public TRegSegUsuario getUsuario(string pUsuario)
        {
            _Usuario = new TSegUsuario(_TransaccionSEG.Conexion);
            return null;
        }
        public string getUsuarioNombre(int pId)
        {
            _Usuario = new TSegUsuario(_TransaccionSEG.Conexion);
            return "";
        }
        public List<TRegSegUsuario> listUsuario()
        {
            _Usuario = new TSegUsuario(_TransaccionSEG.Conexion);
            return null;
        }
        public bool insertUsuario(string pLogin, string pPassword, string pNombre, string pCorreo, int pPerfilAcceso, string pIdioma, bool pActivo, int pUsuarioCrea, bool pCambiaPassword, bool pBloqueado)
        {
            bool result = false;
            return result;
        }
        /// <summary>
        /// Updates a user only when `insupdValidar` accepts the id and login. Otherwise it returns
        /// false without reporting why.
        /// </summary>
        public bool updateUsuario(int pID, string pLogin, string pPassword, string pNombre, string pCorreo, int pPerfilAcceso, string pIdioma, bool pActivo, int pUsuario_Modifica, bool pCambiaPassword, bool pBloqueado)
        {
            bool result = false;
            _Usuario = new TSegUsuario(_TransaccionSEG.Conexion);
            if (_Usuario.insupdValidar(pID, pLogin))
            {
                return _Usuario.updateUsuario(pID, pLogin, pPassword, pNombre, pCorreo, pPerfilAcceso, pIdioma, pActivo, pUsuario_Modifica, pCambiaPassword, pBloqueado);
            }
            else
                return result;
        }
        /// <summary>
        /// Returns what `deleteValidar` decided. When it allows the delete, the delete runs in a
        /// transaction that is committed on success; a failed delete rolls back and throws with the
        /// table object's `MsgError`. A refused delete returns false without touching the data.
        /// </summary>
        public bool deleteUsuario(int pId, int pUsuario_Modifica)
        {
            _Usuario = new TSegUsuario(_TransaccionSEG.Conexion);
            bool result = _Usuario.deleteValidar(pId);
            if (result)
            {
                _TransaccionSEG.BeginTransaction();
                try
                {
                    if (!_Usuario.deleteUsuario(pId, pUsuario_Modifica))
                    {
                        _TransaccionSEG.RollBack();
                        throw new Exception(_Usuario.MsgError);
                    }
                    _TransaccionSEG.Commit();
                }
                catch (Exception err)
                {
                    _TransaccionSEG.RollBack();
                    throw new Exception(err.Message);
                }
            }
            return result;
        }
        public bool insertUsuario(TRegSegUsuario pUsuario)
        {
            bool result = true;
            _Usuario = new TSegUsuario(_TransaccionSEG.Conexion);
            if (_Usuario.insupdValidar(0, pUsuario.Login))
            {
                _TransaccionSEG.BeginTransaction();
                try
                {
                    TManagerTable _Tabla = new TManagerTable(_TransaccionSEG.Conexion);
                    int _ConsecUsuario = _Tabla.GetNext_Identity("Seg_Usuario", "Usuario_ID");
                    _TransaccionSEG.Commit();
                }
                catch (Exception err)
                {
                    _TransaccionSEG.RollBack();
                    throw new Exception(err.Message);
                }
            }
            return result;
        }
        public bool updateUsuario(TRegSegUsuario pUsuario)
        {
            bool result = true;
            _Usuario = new TSegUsuario(_TransaccionSEG.Conexion);
            if (_Usuario.insupdValidar(pUsuario.ID, pUsuario.Login))
            {
                _TransaccionSEG.BeginTransaction();
                try
                {
                    _TransaccionSEG.Commit();
                }
                catch (Exception err)
                {
                    _TransaccionSEG.RollBack();
                    throw new Exception(err.Message);
                }
            }
            return result;
        }
        #endregion
    }
}
