/*
 * Handles reads and writes for three kinds of employee records: children, non-worked hours and
 * incapacity. Each method builds a data-access object on the shared _Transaccion.Conexion and
 * gates the work on ValidarConexion(pConexion). It then makes one or two calls, and reports
 * failure as data instead of throwing. Reads return a record or list whose MsgError carries any
 * error. Writes open a transaction first, roll it back on every failure path, and commit and close
 * only on success. They return an empty string on success and the error text otherwise, and caught
 * exceptions are also logged through Metodos.Save_Msg under a method tag.
 */
using System;
using System.Collections.Generic;
using WELVAVEX.AccesoTablas;
using WELVAVEX.Planillas;
using WELVAVEX.RH;
using Welvavex.Parametros;
using WELVAVEX.Seguridad;
using WELVAVEX.Mensajes;

namespace WELVAVEX.ControlBusiness
{
    public partial class TRH : TControlBusiness
    {
        #region Hijos
        /// <summary>
        /// Fetches one child row by the key Empresa, Empleado, Linea. A found row comes back as the
        /// DAO's own Cols object. A miss, an invalid connection or an exception comes back as a
        /// record with only MsgError filled, so callers must test MsgError rather than null.
        /// </summary>
        public TRegHijos Hijos_Consulta(string pConexion, int pEmpresa, int pEmpleado, int pLinea)
        {
            TRegHijos _Cols = new TRegHijos();
            try
            {
                // The DAO is built on the transaction's connection before validation, so pConexion
                // is only used as a gate and never to open a connection here.
                _Hijos = new THijos(_Transaccion.Conexion);
                if (ValidarConexion(pConexion))
                {
                    _Hijos.Cols.Empresa = pEmpresa;
                    _Hijos.Cols.Empleado = pEmpleado;
                    _Hijos.Cols.Linea = pLinea;
                    // ListKey reads using the three key fields just set and refills _Hijos.Cols.
                    // On failure the empty record created at the top receives the DAO's message
                    // instead.
                    if (_Hijos.ListKey())
                        _Cols = _Hijos.Cols;
                    else
                        _Cols.MsgError = _Hijos.MsgError;
                }
                else
                {
                    TRegHijos _Error = new TRegHijos();
                    _Error.MsgError = "Conexión inválida";
                    _Cols = _Error;
                }
                // Close is reached on both validation branches but not from the catch block.
                _Transaccion.Conexion.Close();
                return _Cols;
            }
            catch (Exception ex)
            {
                TRegHijos _Error = new TRegHijos();
                _Error.MsgError = ex.Message;
                _Cols = _Error;
                // The error text goes both into the returned record and into the log, tagged with
                // the method name.
                Metodos.Save_Msg(this, ex.Message, "Hijos_Consulta ");
                return _Cols;
            }
        }

        /// <summary>
        /// Lists children matching pParam; the DAO decides how the filter is applied. A successful
        /// query can return an empty list. A failure always returns exactly one element whose
        /// MsgError is set, so check the first element's MsgError before treating the list as data.
        /// </summary>
        public List<TRegHijos> Hijos_Lista(string pConexion, ParamFilter pParam)
        {
            List<TRegHijos> _List = new List<TRegHijos>();
            try
            {
                _Hijos = new THijos(_Transaccion.Conexion);
                if (ValidarConexion(pConexion))
                {                   
                    // On success the DAO's ColsList replaces the local empty list outright.
                    if (_Hijos.Listar(pParam))
                        _List = _Hijos.ColsList;
                    else
                    {
                        TRegHijos _Error = new TRegHijos();
                        _Error.MsgError = _Hijos.MsgError;
                        // _List is still the empty list from the top here, so adding gives a
                        // one-element error list, the same shape as the invalid-connection and
                        // exception branches.
                        _List.Add(_Error);
                    }
                }
                else
                {
                    TRegHijos _Error = new TRegHijos();
                    _Error.MsgError = "Conexión inválida";
                    _List = new List<TRegHijos>() { _Error };
                }
                _Transaccion.Conexion.Close();
                return _List;
            }
            catch (Exception ex)
            {
                TRegHijos _Error = new TRegHijos();
                _Error.MsgError = ex.Message;
                _List = new List<TRegHijos>() { _Error };
                Metodos.Save_Msg(this, ex.Message, "Hijos_Lista");
                return _List;
            }
        }

        /// <summary>
        /// Replaces the whole set of children for one employee inside one transaction. It deletes
        /// every existing row for pEmpresa/pEmpleado, then inserts each record of pHijos. The
        /// result is an empty string on success, otherwise the first error met.
        /// </summary>
        public string Hijos_Guardar(string pConexion, int pEmpresa, int pEmpleado, List<TRegHijos> pHijos)
        {
            try
            {
                // The transaction starts before the connection check, which is why the invalid
                // branch below has a transaction to roll back.
                this._Transaccion.BeginTransaction();
                string _Result = "";
                if (ValidarConexion(pConexion))     //VALIDAR CONEXIÓN
                {
                    _Hijos = new THijos(_Transaccion.Conexion);
                    _Hijos.Cols.Empresa = pEmpresa;
                    _Hijos.Cols.Empleado = pEmpleado;
                    // Only Empresa, Empleado and this Linea value are set before Eliminar; the
                    // delete's scope is what the existing comment below describes.
                    _Hijos.Cols.Linea = -1;
                    //ELIMINAR TODOS LOS REGISTROS
                    if (!_Hijos.Eliminar())
                    {
                        // If the delete fails, nothing has been inserted yet, so rolling back
                        // leaves the stored children as they were.
                        this._Transaccion.RollBack();
                        return _Result = _Hijos.MsgError;
                    }

                    // An empty pHijos still runs the delete and then commits. For example, passing
                    // zero items for employee 12 leaves employee 12 with no child rows. A null
                    // pHijos throws here, and the catch rolls back and returns the exception
                    // message.
                    if (pHijos.Count > 0)
                    {
                        foreach (var item in pHijos)
                        {
                            // Cols is replaced by each item as is, so each insert uses the item's
                            // own Empresa and Empleado. pEmpresa and pEmpleado only scope the
                            // delete above, and callers must fill the items' keys consistently.
                            _Hijos.Cols = item;
                            // The first failed insert stops the loop and rolls back the
                            // transaction that holds the delete and any earlier inserts. For
                            // example, with three items where the second fails, the method returns
                            // the second item's error and the commit is never reached.
                            if (!_Hijos.Guardar())
                            {
                                this._Transaccion.RollBack();
                                return _Result = _Hijos.MsgError;
                            }
                        }
                    }               
                }
                else
                {
                    this._Transaccion.RollBack();
                    return _Result = "Conexión inválida";
                }
                // Commit happens only after the delete and all inserts succeed; the connection is
                // then closed and the empty _Result signals success.
                this._Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return _Result;
            }
            catch (Exception ex)
            {
                // Any exception, including one from BeginTransaction or ValidarConexion, rolls
                // back, is logged, and returns the raw exception message as the result string.
                this._Transaccion.RollBack();
                Metodos.Save_Msg(this, ex.Message, "Hijos_Guardar");
                return ex.Message;
            }
        }

        /// <summary>
        /// Deletes child rows using whatever key fields the caller put in pHijos, inside its own
        /// transaction. It returns an empty string on success or the DAO or exception message.
        /// </summary>
        public string Hijos_Eliminar(string pConexion, TRegHijos pHijos)
        {
            try
            {
                this._Transaccion.BeginTransaction();
                string _Result = "";
                if (ValidarConexion(pConexion))     //VALIDAR CONEXIÓN
                {
                    _Hijos = new THijos(_Transaccion.Conexion);
                    // The caller's record is handed straight to the DAO, so the delete's scope
                    // depends entirely on the key values it carries.
                    _Hijos.Cols = pHijos;
                    if (!_Hijos.Eliminar())
                    {
                        this._Transaccion.RollBack();
                        return _Result = _Hijos.MsgError;
                    }
                }
                else
                {
                    this._Transaccion.RollBack();
                    return _Result = "Conexión inválida";
                }
                this._Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return _Result;
            }
            catch (Exception ex)
            {
                this._Transaccion.RollBack();
                Metodos.Save_Msg(this, ex.Message, "Hijos_Eliminar ");
                return ex.Message;
            }
        }
        #endregion

        #region HorasNoLaboradas
        /// <summary>
        /// Fetches one non-worked-hours row by Empresa, Empleado and Numero. It follows the same
        /// contract as Hijos_Consulta: the DAO's Cols on success, otherwise a record with only
        /// MsgError set.
        /// </summary>
        public TRegHorasNoLaboradas HorasNoLaboradas_Consulta(string pConexion, int Empresa, int Empleado, int Numero)
        {
            TRegHorasNoLaboradas _Cols = new TRegHorasNoLaboradas();
            try
            {
                _HorasNoLaboradas = new THorasNoLaboradas(_Transaccion.Conexion);
                if (ValidarConexion(pConexion))
                {
                    _HorasNoLaboradas.Cols.Empresa = Empresa;
                    _HorasNoLaboradas.Cols.Empleado = Empleado;
                    _HorasNoLaboradas.Cols.Numero = Numero;
                    // ListKey searches by the three key fields set just above and refills Cols in
                    // place when it succeeds.
                    if (_HorasNoLaboradas.ListKey())
                        _Cols = _HorasNoLaboradas.Cols;
                    else
                        _Cols.MsgError = _HorasNoLaboradas.MsgError;
                }
                else
                {
                    TRegHorasNoLaboradas _Error = new TRegHorasNoLaboradas();
                    _Error.MsgError = "Conexión inválida";
                    _Cols = _Error;
                }
                _Transaccion.Conexion.Close();
                return _Cols;
            }
            catch (Exception ex)
            {
                TRegHorasNoLaboradas _Error = new TRegHorasNoLaboradas();
                _Error.MsgError = ex.Message;
                _Cols = _Error;
                Metodos.Save_Msg(this, ex.Message, "HorasNoLaboradas_Consulta");
                return _Cols;
            }
        }

        /// <summary>
        /// Lists non-worked-hours rows by pParam. Failure is signalled by a single-element list
        /// carrying MsgError, while an empty list means the query succeeded with no rows.
        /// </summary>
        public List<TRegHorasNoLaboradas> HorasNoLaboradas_Lista(string pConexion, ParamFilter pParam)
        {
            List<TRegHorasNoLaboradas> _List = new List<TRegHorasNoLaboradas>();
            try
            {
                _HorasNoLaboradas = new THorasNoLaboradas(_Transaccion.Conexion);
                if (ValidarConexion(pConexion))
                {
                    
                    if (_HorasNoLaboradas.Listar(pParam))
                        _List = _HorasNoLaboradas.ColsList;
                    else
                    {
                        TRegHorasNoLaboradas _Error = new TRegHorasNoLaboradas();
                        _Error.MsgError = _HorasNoLaboradas.MsgError;
                        _List.Add(_Error);
                    }
                }
                else
                {
                    TRegHorasNoLaboradas _Error = new TRegHorasNoLaboradas();
                    _Error.MsgError = "Conexión inválida";
                    _List = new List<TRegHorasNoLaboradas>() { _Error };
                }
                _Transaccion.Conexion.Close();
                return _List;
            }
            catch (Exception ex)
            {
                TRegHorasNoLaboradas _Error = new TRegHorasNoLaboradas();
                _Error.MsgError = ex.Message;
                _List = new List<TRegHorasNoLaboradas>() { _Error };
                Metodos.Save_Msg(this, ex.Message, "HorasNoLaboradas_Lista");
                return _List;
            }
        }

        /// <summary>
        /// Same list contract as HorasNoLaboradas_Lista, but it runs the DAO's
        /// ConsultarDetalleEmpleadoEstado query with the given filter.
        /// </summary>
        public List<TRegHorasNoLaboradas> HorasNoLaboradas_ConsultaDetalleEmpleadoEstado(string pConexion, ParamFilter pParam)
        {
            List<TRegHorasNoLaboradas> _List = new List<TRegHorasNoLaboradas>();
            try
            {
                _HorasNoLaboradas = new THorasNoLaboradas(_Transaccion.Conexion);
                if (ValidarConexion(pConexion))
                {

                    // Only the DAO call differs from the plain list method; the success, error and
                    // close handling is identical.
                    if (_HorasNoLaboradas.ConsultarDetalleEmpleadoEstado(pParam))
                        _List = _HorasNoLaboradas.ColsList;
                    else
                    {
                        TRegHorasNoLaboradas _Error = new TRegHorasNoLaboradas();
                        _Error.MsgError = _HorasNoLaboradas.MsgError;
                        _List.Add(_Error);
                    }
                }
                else
                {
                    TRegHorasNoLaboradas _Error = new TRegHorasNoLaboradas();
                    _Error.MsgError = "Conexión inválida";
                    _List = new List<TRegHorasNoLaboradas>() { _Error };
                }
                _Transaccion.Conexion.Close();
                return _List;
            }
            catch (Exception ex)
            {
                TRegHorasNoLaboradas _Error = new TRegHorasNoLaboradas();
                _Error.MsgError = ex.Message;
                _List = new List<TRegHorasNoLaboradas>() { _Error };
                Metodos.Save_Msg(this, ex.Message, "HorasNoLaboradas_ConsultaDetalleEmpleadoEstado");
                return _List;
            }
        }

        /// <summary>
        /// Same list contract again, using the DAO's ConsultarPorFecha query; how the filter's
        /// values are read is up to that DAO method.
        /// </summary>
        public List<TRegHorasNoLaboradas> HorasNoLaboradas_ConsultaPorFecha(string pConexion, ParamFilter pParam)
        {
            List<TRegHorasNoLaboradas> _List = new List<TRegHorasNoLaboradas>();
            try
            {
                _HorasNoLaboradas = new THorasNoLaboradas(_Transaccion.Conexion);
                if (ValidarConexion(pConexion))
                {

                    // On a false result the DAO's MsgError is wrapped as the single element of the
                    // returned list.
                    if (_HorasNoLaboradas.ConsultarPorFecha(pParam))
                        _List = _HorasNoLaboradas.ColsList;
                    else
                    {
                        TRegHorasNoLaboradas _Error = new TRegHorasNoLaboradas();
                        _Error.MsgError = _HorasNoLaboradas.MsgError;
                        _List.Add(_Error);
                    }
                }
                else
                {
                    TRegHorasNoLaboradas _Error = new TRegHorasNoLaboradas();
                    _Error.MsgError = "Conexión inválida";
                    _List = new List<TRegHorasNoLaboradas>() { _Error };
                }
                _Transaccion.Conexion.Close();
                return _List;
            }
            catch (Exception ex)
            {
                TRegHorasNoLaboradas _Error = new TRegHorasNoLaboradas();
                _Error.MsgError = ex.Message;
                _List = new List<TRegHorasNoLaboradas>() { _Error };
                Metodos.Save_Msg(this, ex.Message, "HorasNoLaboradas_ConsultaPorFecha");
                return _List;
            }
        }

        /// <summary>
        /// Updates a non-worked-hours row with the caller's record exactly as given, in its own
        /// transaction. It returns an empty string on success or the error text.
        /// </summary>
        public string HorasNoLaboradas_Modificar(string pConexion, TRegHorasNoLaboradas pHorasNoLaboradas)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string _Result = "";
                if (ValidarConexion(pConexion))     //VALIDAR CONEXIÓN
                {
                    _HorasNoLaboradas = new THorasNoLaboradas(_Transaccion.Conexion);
                    _HorasNoLaboradas.Cols = pHorasNoLaboradas;
                    // A failed update rolls back and returns the DAO's message without closing the
                    // connection; Close runs only after Commit.
                    if (!_HorasNoLaboradas.Modificar())
                    {
                        this._Transaccion.RollBack();
                        return _Result = _HorasNoLaboradas.MsgError;
                    }
                }
                else
                {
                    this._Transaccion.RollBack();
                    return _Result = "Conexión inválida";
                }
                this._Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return _Result;
            }
            catch (Exception ex)
            {
                this._Transaccion.RollBack();
                Metodos.Save_Msg(this, ex.Message, "HorasNoLaboradas_Modificar");
                return ex.Message;
            }
        }

        /// <summary>
        /// Saves non-worked hours as a pair of rows in one transaction. First it inserts a
        /// personal-action record of type "HNL" with state "A", then it inserts the hours row under
        /// the Numero that insert produced. If either insert fails, both are rolled back together.
        /// </summary>
        public string HorasNoLaboradas_Guardar(string pConexion, TRegHorasNoLaboradas pHorasNoLaboradas)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string _Result = "";
                if (ValidarConexion(pConexion))     //VALIDAR CONEXIÓN
                {
                    _HorasNoLaboradas = new THorasNoLaboradas(_Transaccion.Conexion);
                    // The caller's record becomes the DAO's Cols, so the Numero assignment further
                    // down is made on this same object.
                    _HorasNoLaboradas.Cols = pHorasNoLaboradas;
                    _AccionPer = new TAccionPersonal(_Transaccion.Conexion);
                    _AccionPer.cols = new TRegAccionPersonal();
                    _AccionPer.cols.Empleado_id = pHorasNoLaboradas.Empleado;
                    _AccionPer.cols.Empresa = pHorasNoLaboradas.Empresa;
                    // If NomCompleto is null, C# string concatenation treats it as empty and the
                    // comment is just the fixed prefix.
                    _AccionPer.cols.Comentario = "Horas no laboradas del empleado: " + pHorasNoLaboradas.NomCompleto;
                    _AccionPer.cols.Tipo = "HNL";
                    _AccionPer.cols.Estado = "A";
                    // The date is taken from the server's local clock at save time. In a .NET
                    // custom format the '/' is replaced by the current culture's date separator,
                    // so the stored text follows that culture.
                    _AccionPer.cols.Fecha = DateTime.Now.ToString("yyyy/MM/dd");
                    _AccionPer.cols.Usuario_Modifica = pHorasNoLaboradas.Usuario_Modifica;

                    // The action row goes first because its Numero is needed below; if it fails,
                    // the hours row is never attempted.
                    if (!_AccionPer.Guardar())
                    {
                        this._Transaccion.RollBack();
                        return _Result = _AccionPer.MsgError;
                    }

                    // This relies on _AccionPer.Guardar having filled cols.Numero. For example, if
                    // the action is stored with Numero 57, the hours row is saved with Numero 57,
                    // overriding whatever Numero the caller sent. Swapping the two saves would
                    // store the hours row under the caller's value.
                    _HorasNoLaboradas.Cols.Numero = _AccionPer.cols.Numero;
                    // A failure here rolls back the same transaction, which also undoes the action
                    // row saved just before.
                    if (!_HorasNoLaboradas.Guardar())
                    {
                        this._Transaccion.RollBack();
                        return _Result = _HorasNoLaboradas.MsgError;
                    }
                }
                else
                {
                    this._Transaccion.RollBack();
                    return _Result = "Conexión inválida";
                }
                this._Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return _Result;
            }
            catch (Exception ex)
            {
                this._Transaccion.RollBack();
                Metodos.Save_Msg(this, ex.Message, "HorasNoLaboradas_Guardar");
                return ex.Message;
            }
        }

        /// <summary>
        /// Deletes one non-worked-hours row by Empresa, Empleado and Numero. Unlike
        /// HorasNoLaboradas_Anular, it makes no call on the linked personal-action record.
        /// </summary>
        public string HorasNoLaboradas_Eliminar(string pConexion, int Empresa, int Empleado, int Numero)
        {
            try
            {
                this._Transaccion.BeginTransaction();
                string _Result = "";
                if (ValidarConexion(pConexion))     //VALIDAR CONEXIÓN
                {
                    _HorasNoLaboradas = new THorasNoLaboradas(_Transaccion.Conexion);
                    _HorasNoLaboradas.Cols.Empresa = Empresa;
                    _HorasNoLaboradas.Cols.Empleado = Empleado;
                    _HorasNoLaboradas.Cols.Numero = Numero;
                    // A false result rolls back and returns the DAO's message; the empty string is
                    // returned only after Commit.
                    if (!_HorasNoLaboradas.Eliminar())
                    {
                        this._Transaccion.RollBack();
                        return _Result = _HorasNoLaboradas.MsgError;
                    }
                }
                else
                {
                    this._Transaccion.RollBack();
                    return _Result = "Conexión inválida";
                }
                this._Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return _Result;
            }
            catch (Exception ex)
            {
                this._Transaccion.RollBack();
                Metodos.Save_Msg(this, ex.Message, "HorasNoLaboradas_Eliminar ");
                return ex.Message;
            }
        }

        /// <summary>
        /// Voids a non-worked-hours entry and its personal-action record in one transaction. It
        /// reloads the hours row, passes it through Modificar, and then calls Anular on the action
        /// that shares the same Empresa, Empleado and Numero. The shared Numero is the link created
        /// by HorasNoLaboradas_Guardar.
        /// </summary>
        public string HorasNoLaboradas_Anular(string pConexion, int Empresa, int Empleado,  int Numero, string Usuario)
        {
            try
            {
                this._Transaccion.BeginTransaction();
                string _Result = "";
                // This state value is applied only to the personal-action record below, not to the
                // hours record.
                string pEstado = "N";
                if (ValidarConexion(pConexion))     //VALIDAR CONEXIÓN
                {
                    _HorasNoLaboradas = new THorasNoLaboradas(_Transaccion.Conexion);
                    _AccionPer = new TAccionPersonal(_Transaccion.Conexion);

                    // A fresh record clears anything left in the shared _HorasNoLaboradas field by
                    // an earlier call before the key and user are set.
                    _HorasNoLaboradas.Cols = new TRegHorasNoLaboradas();
                    _HorasNoLaboradas.Cols.Empresa = Empresa;
                    _HorasNoLaboradas.Cols.Empleado = Empleado;
                    _HorasNoLaboradas.Cols.Numero = Numero;
                    _HorasNoLaboradas.Cols.Usuario_Modifica = Usuario;

                    // The boolean from ListKey is not checked, so Modificar below runs on whatever
                    // Cols holds after this call.
                    _HorasNoLaboradas.ListKey();

                    // The hours update runs before the action is voided; if it fails, the action
                    // is left untouched.
                    if (!_HorasNoLaboradas.Modificar())
                    {
                        this._Transaccion.RollBack();
                        return _Result = _HorasNoLaboradas.MsgError;
                    }

                    // A fresh action record carries only the key, the "N" state and the user.
                    // Anular therefore works from these fields and not from a loaded row.
                    _AccionPer.cols = new TRegAccionPersonal();
                    _AccionPer.cols.Empresa = Empresa;
                    _AccionPer.cols.Empleado_id = Empleado;
                    _AccionPer.cols.Numero = Numero;
                    _AccionPer.cols.Estado = pEstado;
                    _AccionPer.cols.Usuario_Modifica = Usuario;

                    // If voiding the action fails, the rollback also undoes the hours update made
                    // above.
                    if (!_AccionPer.Anular())
                    {
                        this._Transaccion.RollBack();
                        return _Result = _AccionPer.MsgError;
                    }
                }
                else
                {
                    this._Transaccion.RollBack();
                    return _Result = "Conexión inválida";
                }
                this._Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return _Result;
            }
            catch (Exception ex)
            {
                this._Transaccion.RollBack();
                Metodos.Save_Msg(this, ex.Message, "HorasNoLaboradas_Anular");
                return ex.Message;
            }
        }
        #endregion

        #region Incapacidad
        /// <summary>
        /// Fetches one incapacity row by Empresa, Empleado and Numero. It follows the same
        /// single-record contract as the other _Consulta methods: the DAO's Cols on success,
        /// otherwise a record with only MsgError set.
        /// </summary>
        public TRegIncapacidad Incapacidad_Consulta(String pConexion, int Empresa, int Empleado, int Numero)
        {
            TRegIncapacidad _Cols = new TRegIncapacidad();
            try
            {
                _Incapacidad = new TIncapacidad(_Transaccion.Conexion);
                if (ValidarConexion(pConexion))
                {
                    _Incapacidad.Cols.Empresa = Empresa;
                    _Incapacidad.Cols.Empleado = Empleado;
                    _Incapacidad.Cols.Numero = Numero;
                    // On a failed lookup the initially empty record gets the DAO's message and is
                    // returned in place of the row.
                    if (_Incapacidad.ListKey())
                        _Cols = _Incapacidad.Cols;
                    else
                        _Cols.MsgError = _Incapacidad.MsgError;
                }
                else
                {
                    TRegIncapacidad _Error = new TRegIncapacidad();
                    _Error.MsgError = "Conexión inválida";
                    _Cols = _Error;
                }
                _Transaccion.Conexion.Close();
                return _Cols;
            }
            catch (Exception ex)
            {
                TRegIncapacidad _Error = new TRegIncapacidad();
                _Error.MsgError = ex.Message;
                _Cols = _Error;
                Metodos.Save_Msg(this, ex.Message, "Incapacidad_Consulta");
                return _Cols;
            }
        }

        /// <summary>
        /// Lists incapacity rows by pParam. The result is a possibly empty list on success, or one
        /// element with MsgError on any failure.
        /// </summary>
        public List<TRegIncapacidad> Incapacidad_Lista(string pConexion, ParamFilter pParam)
        {
            List<TRegIncapacidad> _List = new List<TRegIncapacidad>();
            try
            {
                _Incapacidad = new TIncapacidad(_Transaccion.Conexion);
                if (ValidarConexion(pConexion))
                {
                    
                    if (_Incapacidad.Listar(pParam))
                        _List = _Incapacidad.ColsList;
                    else
                    {
                        TRegIncapacidad _Error = new TRegIncapacidad();
                        _Error.MsgError = _Incapacidad.MsgError;
                        _List.Add(_Error);
                    }
                }
                else
                {
                    TRegIncapacidad _Error = new TRegIncapacidad();
                    _Error.MsgError = "Conexión inválida";
                    _List = new List<TRegIncapacidad>() { _Error };
                }
                _Transaccion.Conexion.Close();
                return _List;
            }
            catch (Exception ex)
            {
                TRegIncapacidad _Error = new TRegIncapacidad();
                _Error.MsgError = ex.Message;
                _List = new List<TRegIncapacidad>() { _Error };
                Metodos.Save_Msg(this, ex.Message, "Incapacidad_Lista");
                return _List;
            }
        }

        /// <summary>
        /// Runs the DAO's ConsultarDetalleIncapacidadPorEstado query with pParam, using the same
        /// single-error-element list contract.
        /// </summary>
        public List<TRegIncapacidad> Incapacidad_ConsultarDetalleIncapacidad(string pConexion, ParamFilter pParam)
        {
            List<TRegIncapacidad> _List = new List<TRegIncapacidad>();
            try
            {
                _Incapacidad = new TIncapacidad(_Transaccion.Conexion);
                if (ValidarConexion(pConexion))
                {

                    // The public name and the DAO method name differ; what the filter must contain
                    // is decided by that DAO method.
                    if (_Incapacidad.ConsultarDetalleIncapacidadPorEstado(pParam))
                        _List = _Incapacidad.ColsList;
                    else
                    {
                        TRegIncapacidad _Error = new TRegIncapacidad();
                        _Error.MsgError = _Incapacidad.MsgError;
                        _List.Add(_Error);
                    }
                }
                else
                {
                    TRegIncapacidad _Error = new TRegIncapacidad();
                    _Error.MsgError = "Conexión inválida";
                    _List = new List<TRegIncapacidad>() { _Error };
                }
                _Transaccion.Conexion.Close();
                return _List;
            }
            catch (Exception ex)
            {
                TRegIncapacidad _Error = new TRegIncapacidad();
                _Error.MsgError = ex.Message;
                _List = new List<TRegIncapacidad>() { _Error };
                Metodos.Save_Msg(this, ex.Message, "Incapacidad_ConsultarDetalleIncapacidad");
                return _List;
            }
        }

        /// <summary>
        /// Lists incapacity header rows for one company, filtered by Estado and TipoAccion passed
        /// as plain values rather than a ParamFilter. It has the same list and error contract as
        /// the other list methods.
        /// </summary>
        public List<TRegIncapacidad> Incapacidad_ConsultaIncapacidadEncabezado(string pConexion, int Empresa, string Estado, string TipoAccion)
        {
            List<TRegIncapacidad> _List = new List<TRegIncapacidad>();
            try
            {
                _Incapacidad = new TIncapacidad(_Transaccion.Conexion);
                if (ValidarConexion(pConexion))
                {

                    // The three arguments go straight to the DAO query; blank or null strings are
                    // passed through unchanged.
                    if (_Incapacidad.ConsultaIncapacidadEncabezado(Empresa, Estado, TipoAccion))
                        _List = _Incapacidad.ColsList;
                    else
                    {
                        TRegIncapacidad _Error = new TRegIncapacidad();
                        _Error.MsgError = _Incapacidad.MsgError;
                        _List.Add(_Error);
                    }
                }
                else
                {
                    TRegIncapacidad _Error = new TRegIncapacidad();
                    _Error.MsgError = "Conexión inválida";
                    _List = new List<TRegIncapacidad>() { _Error };
                }
                _Transaccion.Conexion.Close();
                return _List;
            }
            catch (Exception ex)
            {
                TRegIncapacidad _Error = new TRegIncapacidad();
                _Error.MsgError = ex.Message;
                _List = new List<TRegIncapacidad>() { _Error };
                // Exceptions from this method are logged under the tag
                // Incapacidad_ConsultarDetalleIncapacidadPorEstado, so log searches must use that
                // name.
                Metodos.Save_Msg(this, ex.Message, "Incapacidad_ConsultarDetalleIncapacidadPorEstado");
                return _List;
            }
        }

        /// <summary>
        /// Updates an incapacity row with the caller's record as given, in its own transaction,
        /// returning an empty string or the error text.
        /// </summary>
        public string Incapacidad_Modificar(string pConexion, TRegIncapacidad pIncapacidad)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string _Result = "";
                if (ValidarConexion(pConexion))     //VALIDAR CONEXIÓN
                {
                    _Incapacidad = new TIncapacidad(_Transaccion.Conexion);
                    _Incapacidad.Cols = pIncapacidad;
                    // A false result rolls back and returns the DAO's message; otherwise the
                    // method commits, closes and returns the empty string.
                    if (!_Incapacidad.Modificar())
                    {
                        this._Transaccion.RollBack();
                        return _Result = _Incapacidad.MsgError;
                    }
                }
                else
                {
                    this._Transaccion.RollBack();
                    return _Result = "Conexión inválida";
                }
                this._Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return _Result;
            }
            catch (Exception ex)
            {
                this._Transaccion.RollBack();
                Metodos.Save_Msg(this, ex.Message, "Incapacidad_Modificar");
                return ex.Message;
            }
        }

        /// <summary>
        /// Inserts an incapacity row from the caller's record in a transaction. Unlike
        /// HorasNoLaboradas_Guardar, it creates no personal-action record and does not assign
        /// Numero, so whatever the record carries is saved.
        /// </summary>
        public string Incapacidad_Guardar(string pConexion, TRegIncapacidad pIncapacidad)
        {
            try
            {
                this._Transaccion.BeginTransaction();
                string _Result = "";
                if (ValidarConexion(pConexion))     //VALIDAR CONEXIÓN
                {
                    _Incapacidad = new TIncapacidad(_Transaccion.Conexion);
                    _Incapacidad.Cols = pIncapacidad;
                    // Only this single insert is inside the transaction, so a failure rolls back
                    // just this row.
                    if (!_Incapacidad.Guardar())
                    {
                        this._Transaccion.RollBack();
                        return _Result = _Incapacidad.MsgError;
                    }
                }
                else
                {
                    this._Transaccion.RollBack();
                    return _Result = "Conexión inválida";
                }
                this._Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return _Result;
            }
            catch (Exception ex)
            {
                this._Transaccion.RollBack();
                Metodos.Save_Msg(this, ex.Message, "Incapacidad_Guardar");
                return ex.Message;
            }
        }

        /// <summary>
        /// Deletes one incapacity row by Empresa, Empleado and Numero in its own transaction, with
        /// no change to any other record.
        /// </summary>
        public string Incapacidad_Eliminar(string pConexion, int Empresa, int Empleado, int Numero)
        {
            try
            {
                this._Transaccion.BeginTransaction();
                string _Result = "";
                if (ValidarConexion(pConexion))     //VALIDAR CONEXIÓN
                {
                    _Incapacidad = new TIncapacidad(_Transaccion.Conexion);
                    _Incapacidad.Cols.Empresa = Empresa;
                    _Incapacidad.Cols.Empleado = Empleado;
                    _Incapacidad.Cols.Numero = Numero;
                    // A failed delete rolls back and returns the DAO's message; success commits,
                    // closes the connection and returns the empty string.
                    if (!_Incapacidad.Eliminar())
                    {
                        this._Transaccion.RollBack();
                        return _Result = _Incapacidad.MsgError;
                    }
                }
                else
                {
                    this._Transaccion.RollBack();
                    return _Result = "Conexión inválida";
                }
                this._Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return _Result;
            }
            catch (Exception ex)
            {
                this._Transaccion.RollBack();
                Metodos.Save_Msg(this, ex.Message, "Incapacidad_Eliminar ");
                return ex.Message;
            }
        }
        #endregion
    }   
}
