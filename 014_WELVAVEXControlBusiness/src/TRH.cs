/*
 * Business-layer access to periodic personnel actions, which are header and detail records, for
 * one company and employee at a time. Each public method checks the connection name with
 * ValidarConexion and drives a table-access object bound to the shared _Transaccion connection.
 * Failures come back as values rather than exceptions. Reads return the table object's record or
 * list, or a record that carries only MsgError. Writes run in a transaction that is committed and
 * closed on success or rolled back on failure, and they return an empty string or the error text.
 * The Aplicar methods chain several writes into one transaction, and caught exceptions are also
 * logged through Metodos.Save_Msg under the method's name.
 */
using WELVAVEX.AccesoTablas;
using WELVAVEX.Bancos;
using WELVAVEX.Generales;
using WELVAVEX.Mensajes;
using Welvavex.Parametros;
using WELVAVEX.Planillas;
using WELVAVEX.RH;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Security.Cryptography;


namespace WELVAVEX.ControlBusiness
{
    public partial class TRH: TControlBusiness
    {
        /// <summary>
        /// Starts as an empty string in the constructor. The methods shown report their errors
        /// through return values and MsgError on records instead of this property.
        /// </summary>
        public string MsgErrores { get; set; }

        /// <summary>
        /// Table-access objects held on the instance. The methods shown assign a fresh one on
        /// _Transaccion.Conexion at the start of each call rather than reuse one from an earlier
        /// call, so calls on one instance share these fields and _Transaccion.
        /// </summary>
        TAumentos _Aumentos;
        TCargaAumentoExcel _CargaAumentoExcel;
        TCargaAumentoExcelDetalle _CargaAumentoExcelDetalle;
        TCategoriasAP _CategoriasAP;
        TCese _Cese;
        TDocumentosxEmpleado _DocumentosxEmpleado;
        TEmpleado _Empleado;
        TEmpleadosDistribucion _EmpleadosDistribucion;
        TEmpleadosUbicacion _EmpleadosUbicacion;
        THijos _Hijos;
        THorasNoLaboradas _HorasNoLaboradas;
        TIncapacidad _Incapacidad;
        TLiquidacion _Liquidacion;
        TParametrosGenerales _ParametrosGenerales;
        TPlanilla _Planilla;
        TPermisos _Permisos;
        TPreLiquidacion _PreLiquidacion;
        TPreLiquidacionCXC _PreLiquidacionCXC;
        TPreLiquidacionSalario _PreLiquidacionSalario;
        TPreLiquidacionSalDevengados _PreLiquidacionSalDevengados;
        TCambioPuestos _CambioPuesto;
        TSuspension _Suspension;
        /// <summary>
        /// Fully qualified because the unqualified name TRH inside this class resolves to the class
        /// itself.
        /// </summary>
        WELVAVEX.RH.TRH _TRH;
        TRecargos _Recargos;

        TCBInterfazAuxiliares _CBInterfazAux;
        TCBDetalleInterfazAuxiliares _CBDeTInterfazAux;
        TTipoAccionInformativa _TipoAccionInformativa;
        TTipoCxC _TipoCxC;
        TTipoDocumentos _TipoDocumentos;
        TTipoIncapacidad _TipoIncapacidad;
        TTraslado _Traslado;
        TCategoria _Categoria;
        TAccionPersonal _AccionPer;
        TAccionPeriodicoDetalle _AccionPeriodicoDetalle;
        TAccionPeriodicoEncabezado _AccionPeriodicoEncabezado;
        TCambioPuestos _CambioPuestos;

        /// <summary>
        /// Passes GalvoVel.Planillas and GalvoVel.RH to the TControlBusiness constructor and leaves
        /// MsgErrores empty.
        /// </summary>
        public TRH() : base(GalvoVel.Planillas, GalvoVel.RH)
        {
            MsgErrores = "";
        }

        #region TAccionPeriodicoDetalle
        /// <summary>
        /// Returns the detail rows matched by pParam without opening a transaction. If Listar fails
        /// or the connection is rejected, the list holds one record whose MsgError carries the
        /// reason, so callers must check MsgError on the first element rather than treat any
        /// non-empty list as data.
        /// </summary>
        public List<TRegAccionPeriodicoDetalle> AccionPeriodicoDetalle_Lista(string pConexion, ParamFilter pParam)
        {
            List<TRegAccionPeriodicoDetalle> Lista = new List<TRegAccionPeriodicoDetalle>();
            try
            {
                _AccionPeriodicoDetalle = new TAccionPeriodicoDetalle(_Transaccion.Conexion);
                if (ValidarConexion(pConexion))
                {
                    if (_AccionPeriodicoDetalle.Listar(pParam))
                    {
                        // On success the returned list is the table object's own ColsList, since
                        // List is a reference type and the assignment does not copy it.
                        Lista = _AccionPeriodicoDetalle.ColsList;
                    }
                    else
                    {
                        // Lista is still the empty list created at the top, so this yields exactly
                        // one error record.
                        TRegAccionPeriodicoDetalle Consulta = new TRegAccionPeriodicoDetalle();
                        Consulta.MsgError = _AccionPeriodicoDetalle.MsgError;
                        Lista.Add(Consulta);
                    }
                }
                else
                {
                    TRegAccionPeriodicoDetalle Consulta = new TRegAccionPeriodicoDetalle();
                    Consulta.MsgError = "Conexión inválida";
                    Lista = new List<TRegAccionPeriodicoDetalle> { Consulta };
                }
                // Reached on both the success path and the invalid-connection path, so the
                // connection is closed after either.
                _Transaccion.Conexion.Close();
                return Lista;
            }
            catch (Exception ex)
            {
                // Any exception inside the try, including one raised while closing the connection,
                // becomes a one-record error list and is logged; nothing is rethrown.
                TRegAccionPeriodicoDetalle Consulta = new TRegAccionPeriodicoDetalle();
                Consulta.MsgError = ex.Message;
                Lista = new List<TRegAccionPeriodicoDetalle> { Consulta };
                Metodos.Save_Msg(this, ex.Message, "AccionPeriodicoDetalle_Lista");
                return Lista;
            }
        }

        /// <summary>
        /// Same return and error conventions as AccionPeriodicoDetalle_Lista. The selection is
        /// passed as company, number and state values straight to ListarPorEstadoDistintoDe instead
        /// of through a ParamFilter.
        /// </summary>
        public List<TRegAccionPeriodicoDetalle> AccionPeriodicoDetalle_ListarPorEstadoDistintoDe(string pConexion, int pEmpresa, int pNumero, String pEstado)
        {
            List<TRegAccionPeriodicoDetalle> Lista = new List<TRegAccionPeriodicoDetalle>();
            try
            {
                _AccionPeriodicoDetalle = new TAccionPeriodicoDetalle(_Transaccion.Conexion);
                if (ValidarConexion(pConexion))
                {
                    if (_AccionPeriodicoDetalle.ListarPorEstadoDistintoDe(pEmpresa, pNumero, pEstado))
                    {
                        Lista = _AccionPeriodicoDetalle.ColsList;
                    }
                    else
                    {
                        TRegAccionPeriodicoDetalle Consulta = new TRegAccionPeriodicoDetalle();
                        Consulta.MsgError = _AccionPeriodicoDetalle.MsgError;
                        Lista.Add(Consulta);
                    }
                }
                else
                {
                    TRegAccionPeriodicoDetalle Consulta = new TRegAccionPeriodicoDetalle();
                    Consulta.MsgError = "Conexión inválida";
                    Lista = new List<TRegAccionPeriodicoDetalle> { Consulta };
                }
                _Transaccion.Conexion.Close();
                return Lista;
            }
            catch (Exception ex)
            {
                TRegAccionPeriodicoDetalle Consulta = new TRegAccionPeriodicoDetalle();
                Consulta.MsgError = ex.Message;
                Lista = new List<TRegAccionPeriodicoDetalle> { Consulta };
                Metodos.Save_Msg(this, ex.Message, "AccionPeriodicoDetalle_Lista");
                return Lista;
            }
        }

        /// <summary>
        /// Writes the caller's detail record inside its own transaction and returns an empty string
        /// on success or the error text otherwise. The transaction begins before ValidarConexion
        /// runs, which is why the invalid-connection branch must roll back as well.
        /// </summary>
        public string AccionPeriodicoDetalle_Modificar(string pConexion, TRegAccionPeriodicoDetalle pAccionPeriodicoDetalle)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string resultado = "";

                if (ValidarConexion(pConexion))
                {
                    _AccionPeriodicoDetalle = new TAccionPeriodicoDetalle(_Transaccion.Conexion);
                    // The caller's record becomes the table object's Cols, so Modificar works on
                    // exactly the values passed in.
                    _AccionPeriodicoDetalle.Cols = pAccionPeriodicoDetalle;
                    if (!_AccionPeriodicoDetalle.Modificar())
                    {
                        _Transaccion.RollBack();
                        return resultado = _AccionPeriodicoDetalle.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return resultado = "Conexión inválida";
                }

                // Reached only when the connection check and the write both succeeded. resultado
                // is still empty here, and that empty string is the success signal.
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return resultado;
            }
            catch (Exception ex)
            {
                // Exceptions roll back the transaction and are returned as their message rather
                // than rethrown.
                _Transaccion.RollBack();
                Metodos.Save_Msg(this, ex.Message, "AccionPeriodicoDetalle_Modificar ");
                return ex.Message;
            }
        }

        /// <summary>
        /// Inserts the caller's detail record with the same transaction, rollback and return-value
        /// rules as AccionPeriodicoDetalle_Modificar.
        /// </summary>
        public string AccionPeriodicoDetalle_Guardar(string pConexion, TRegAccionPeriodicoDetalle pAccionPeriodicoDetalle)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string resultado = "";

                if (ValidarConexion(pConexion))
                {
                    _AccionPeriodicoDetalle = new TAccionPeriodicoDetalle(_Transaccion.Conexion);
                    _AccionPeriodicoDetalle.Cols = pAccionPeriodicoDetalle;
                    if (!_AccionPeriodicoDetalle.Guardar())
                    {
                        _Transaccion.RollBack();
                        return resultado = _AccionPeriodicoDetalle.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return resultado = "Conexión inválida";
                }

                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return resultado;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                Metodos.Save_Msg(this, ex.Message, "AccionPeriodicoDetalle_Guardar");
                return ex.Message;
            }
        }

        /// <summary>
        /// Deletes detail rows identified by company, employee, action number and detail id. These
        /// values go straight to Eliminar without being placed on Cols, unlike the header delete.
        /// Both Aplicar methods call the same Eliminar with an id of 0 before rewriting an action's
        /// detail.
        /// </summary>
        public string AccionPeriodicoDetalle_Eliminar(string pConexion, int pEmpresa, int pEmpleado, int pNumero, int pId)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string resultado = "";

                if (ValidarConexion(pConexion))
                {
                    _AccionPeriodicoDetalle = new TAccionPeriodicoDetalle(_Transaccion.Conexion);
                    if (!_AccionPeriodicoDetalle.Eliminar(pEmpresa, pEmpleado, pNumero, pId))
                    {
                        _Transaccion.RollBack();
                        return resultado = _AccionPeriodicoDetalle.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return resultado = "Conexión inválida";
                }

                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return resultado;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                Metodos.Save_Msg(this, ex.Message, "AccionPeriodicoDetalle_Eliminar ");
                return ex.Message;
            }
        }
        #endregion


        #region TAccionPeriodicoEncabezado
        /// <summary>
        /// Loads one header by the composite key of company, employee and number. The key is placed
        /// on the fresh table object's Cols and ListKey fills in the rest. On success the returned
        /// object is that Cols record; on failure or an invalid connection it is a record carrying
        /// MsgError.
        /// </summary>
        public TRegAccionPeriodicoEncabezado AccionPeriodicoEncabezado_Consulta(string pConexion, int pEmpresa, int pEmpleado, int pNumero)
        {
            TRegAccionPeriodicoEncabezado Consulta = new TRegAccionPeriodicoEncabezado();
            try
            {
                _AccionPeriodicoEncabezado = new TAccionPeriodicoEncabezado(_Transaccion.Conexion);
                if (ValidarConexion(pConexion))
                {
                    _AccionPeriodicoEncabezado.Cols.Empresa = pEmpresa;
                    _AccionPeriodicoEncabezado.Cols.Empleado = pEmpleado;
                    _AccionPeriodicoEncabezado.Cols.Numero = pNumero;
                    if (_AccionPeriodicoEncabezado.ListKey())
                    {
                        Consulta = _AccionPeriodicoEncabezado.Cols;
                    }
                    else
                    {
                        // Here Consulta is still the blank record created before the try, so the
                        // result carries only the error message and none of the key values that
                        // were passed in.
                        Consulta.MsgError = _AccionPeriodicoEncabezado.MsgError;
                    }
                }
                else
                {
                    TRegAccionPeriodicoEncabezado Err = new TRegAccionPeriodicoEncabezado();
                    Err.MsgError = "Conexión inválida";
                    Consulta = Err;
                }
                // No transaction is used for this single read; the connection is closed on both
                // the success and the invalid-connection paths.
                _Transaccion.Conexion.Close();
                return Consulta;
            }
            catch (Exception ex)
            {
                TRegAccionPeriodicoEncabezado Err = new TRegAccionPeriodicoEncabezado();
                Err.MsgError = ex.Message;
                Consulta = Err;
                Metodos.Save_Msg(this, ex.Message, "AccionPeriodicoEncabezado_Consulta");
                return Consulta;
            }
        }

        /// <summary>
        /// Header counterpart of AccionPeriodicoDetalle_Lista: rows matched by pParam, or one
        /// record with MsgError when listing fails, the connection is rejected or an exception
        /// occurs.
        /// </summary>
        public List<TRegAccionPeriodicoEncabezado> AccionPeriodicoEncabezado_Lista(string pConexion, ParamFilter pParam)
        {
            List<TRegAccionPeriodicoEncabezado> Lista = new List<TRegAccionPeriodicoEncabezado>();
            try
            {
                _AccionPeriodicoEncabezado = new TAccionPeriodicoEncabezado(_Transaccion.Conexion);
                if (ValidarConexion(pConexion))
                {
                    if (_AccionPeriodicoEncabezado.Listar(pParam))
                    {
                        Lista = _AccionPeriodicoEncabezado.ColsList;
                    }
                    else
                    {
                        TRegAccionPeriodicoEncabezado Consulta = new TRegAccionPeriodicoEncabezado();
                        Consulta.MsgError = _AccionPeriodicoEncabezado.MsgError;
                        Lista.Add(Consulta);
                    }
                }
                else
                {
                    TRegAccionPeriodicoEncabezado Consulta = new TRegAccionPeriodicoEncabezado();
                    Consulta.MsgError = "Conexión inválida";
                    Lista = new List<TRegAccionPeriodicoEncabezado> { Consulta };
                }
                _Transaccion.Conexion.Close();
                return Lista;
            }
            catch (Exception ex)
            {
                TRegAccionPeriodicoEncabezado Consulta = new TRegAccionPeriodicoEncabezado();
                Consulta.MsgError = ex.Message;
                Lista = new List<TRegAccionPeriodicoEncabezado> { Consulta };
                Metodos.Save_Msg(this, ex.Message, "AccionPeriodicoEncabezado_Lista");
                return Lista;
            }
        }

        /// <summary>
        /// Lists headers for a company and number through ConsultaEncabezadoAccionPersonal. No
        /// employee is given, unlike AccionPeriodicoEncabezado_Consulta, so the result is a list
        /// and follows the one-error-record convention.
        /// </summary>
        public List<TRegAccionPeriodicoEncabezado> AccionPeriodicoEncabezado_ConsultaEncabezadoAccionPersonal(string pConexion, int Empresa, int Numero)
        {
            List<TRegAccionPeriodicoEncabezado> Lista = new List<TRegAccionPeriodicoEncabezado>();
            try
            {
                _AccionPeriodicoEncabezado = new TAccionPeriodicoEncabezado(_Transaccion.Conexion);
                if (ValidarConexion(pConexion))
                {
                    if (_AccionPeriodicoEncabezado.ConsultaEncabezadoAccionPersonal(Empresa, Numero))
                    {
                        Lista = _AccionPeriodicoEncabezado.ColsList;
                    }
                    else
                    {
                        TRegAccionPeriodicoEncabezado Consulta = new TRegAccionPeriodicoEncabezado();
                        Consulta.MsgError = _AccionPeriodicoEncabezado.MsgError;
                        Lista.Add(Consulta);
                    }
                }
                else
                {
                    TRegAccionPeriodicoEncabezado Consulta = new TRegAccionPeriodicoEncabezado();
                    Consulta.MsgError = "Conexión inválida";
                    Lista = new List<TRegAccionPeriodicoEncabezado> { Consulta };
                }
                _Transaccion.Conexion.Close();
                return Lista;
            }
            catch (Exception ex)
            {
                TRegAccionPeriodicoEncabezado Consulta = new TRegAccionPeriodicoEncabezado();
                Consulta.MsgError = ex.Message;
                Lista = new List<TRegAccionPeriodicoEncabezado> { Consulta };
                Metodos.Save_Msg(this, ex.Message, "AccionPeriodicoEncabezado_ConsultaEncabezadoAccionPersonal");
                return Lista;
            }
        }

        /// <summary>
        /// Updates a header from the caller's record inside a transaction and returns an empty
        /// string or the error text, rolling back on every failure path.
        /// </summary>
        public string AccionPeriodicoEncabezado_Modificar(string pConexion, TRegAccionPeriodicoEncabezado pAccionPeriodicoEncabezado)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string resultado = "";

                if (ValidarConexion(pConexion))
                {
                    _AccionPeriodicoEncabezado = new TAccionPeriodicoEncabezado(_Transaccion.Conexion);
                    _AccionPeriodicoEncabezado.Cols = pAccionPeriodicoEncabezado;
                    if (!_AccionPeriodicoEncabezado.Modificar())
                    {
                        _Transaccion.RollBack();
                        return resultado = _AccionPeriodicoEncabezado.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return resultado = "Conexión inválida";
                }

                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return resultado;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                Metodos.Save_Msg(this, ex.Message, "AccionPeriodicoEncabezado_Modificar");
                return ex.Message;
            }
        }

        /// <summary>
        /// Hands the whole caller record to ActualizarEstado inside a transaction. Which columns
        /// are written is decided by the table object; this method only supplies the record and
        /// handles commit or rollback.
        /// </summary>
        public string AccionPeriodicoEncabezado_ActualizarEstado(string pConexion, TRegAccionPeriodicoEncabezado pAccionPeriodicoEncabezado)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string resultado = "";

                if (ValidarConexion(pConexion))
                {
                    _AccionPeriodicoEncabezado = new TAccionPeriodicoEncabezado(_Transaccion.Conexion);
                    _AccionPeriodicoEncabezado.Cols = pAccionPeriodicoEncabezado;
                    if (!_AccionPeriodicoEncabezado.ActualizarEstado())
                    {
                        _Transaccion.RollBack();
                        return resultado = _AccionPeriodicoEncabezado.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return resultado = "Conexión inválida";
                }

                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return resultado;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                Metodos.Save_Msg(this, ex.Message, "AccionPeriodicoEncabezado_ActualizarEstado");
                return ex.Message;
            }
        }


        /// <summary>
        /// Inserts the caller's header record inside a transaction and returns an empty string on
        /// success or the error text after rolling back.
        /// </summary>
        public string AccionPeriodicoEncabezado_Guardar(string pConexion, TRegAccionPeriodicoEncabezado pAccionPeriodicoEncabezado)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string resultado = "";

                if (ValidarConexion(pConexion))
                {
                    _AccionPeriodicoEncabezado = new TAccionPeriodicoEncabezado(_Transaccion.Conexion);
                    _AccionPeriodicoEncabezado.Cols = pAccionPeriodicoEncabezado;
                    if (!_AccionPeriodicoEncabezado.Guardar())
                    {
                        _Transaccion.RollBack();
                        return resultado = _AccionPeriodicoEncabezado.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return resultado = "Conexión inválida";
                }

                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return resultado;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                Metodos.Save_Msg(this, ex.Message, "AccionPeriodicoEncabezado_Guardar");
                return ex.Message;
            }
        }

        /// <summary>
        /// The key is set on the Cols of a fresh table object and Eliminar takes no arguments. As a
        /// result, company, employee and number are the only values this method places on the
        /// record that Eliminar works from.
        /// </summary>
        public string AccionPeriodicoEncabezado_Eliminar(string pConexion, int pEmpresa, int pEmpleado, int pNumero)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string resultado = "";

                if (ValidarConexion(pConexion))
                {
                    _AccionPeriodicoEncabezado = new TAccionPeriodicoEncabezado(_Transaccion.Conexion);
                    _AccionPeriodicoEncabezado.Cols.Empresa = pEmpresa;
                    _AccionPeriodicoEncabezado.Cols.Empleado = pEmpleado;
                    _AccionPeriodicoEncabezado.Cols.Numero = pNumero;
                    if (!_AccionPeriodicoEncabezado.Eliminar())
                    {
                        _Transaccion.RollBack();
                        return resultado = _AccionPeriodicoEncabezado.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return resultado = "Conexión inválida";
                }

                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return resultado;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                Metodos.Save_Msg(this, ex.Message, "AccionPeriodicoEncabezado_Eliminar ");
                return ex.Message;
            }
        }

        /// <summary>
        /// Runs ValidarFechas on the caller's record without opening a transaction. On success it
        /// returns the table object's Cols, which was set from that record. A failed check returns
        /// a new record that carries only MsgError, so the caller's other fields are not echoed
        /// back in that case.
        /// </summary>
        public TRegAccionPeriodicoEncabezado AccionPeriodicoEncabezado_ValidarFechas(string pConexion, TRegAccionPeriodicoEncabezado pAccionPeriodicoEncabezado)
        {
            TRegAccionPeriodicoEncabezado Consulta = new TRegAccionPeriodicoEncabezado();
            try
            {
                _AccionPeriodicoEncabezado = new TAccionPeriodicoEncabezado(_Transaccion.Conexion);
                if (ValidarConexion(pConexion))
                {
                    _AccionPeriodicoEncabezado.Cols = pAccionPeriodicoEncabezado;
                    if (_AccionPeriodicoEncabezado.ValidarFechas())
                    {
                        Consulta = _AccionPeriodicoEncabezado.Cols;
                    }
                    else
                    {
                        Consulta.MsgError = _AccionPeriodicoEncabezado.MsgError;
                    }
                }
                else
                {
                    TRegAccionPeriodicoEncabezado Err = new TRegAccionPeriodicoEncabezado();
                    Err.MsgError = "Conexión inválida";
                    Consulta = Err;
                }
                _Transaccion.Conexion.Close();
                return Consulta;
            }
            catch (Exception ex)
            {
                TRegAccionPeriodicoEncabezado Err = new TRegAccionPeriodicoEncabezado();
                Err.MsgError = ex.Message;
                Consulta = Err;
                Metodos.Save_Msg(this, ex.Message, "AccionPeriodicoEncabezado_Consulta");
                return Consulta;
            }
        }
        #endregion

        #region Aplicar

        /// <summary>
        /// Posts one vacation action per employee selected by FiltroPor, all in a single
        /// transaction. For each employee it saves a header, lowers the employee's vacation balance
        /// and replaces the action's detail rows with copies of listaDetalle. Any failure throws,
        /// rolls back every employee's changes, logs and returns the message, while success returns
        /// an empty string. The connection is checked before anything is created, so an invalid
        /// connection returns its message with no transaction to undo.
        /// </summary>
        public string AccionPeriodicoEncabezado_AplicarVacaciones(string pConexion, string FiltroPor, int Area, int Depto, int Seccion, int Oficina, int TipoPlanilla, TRegAccionPeriodicoEncabezado Encabezado, List<TRegAccionPeriodicoDetalle> listaDetalle)
        {
            string resultado = "";
            if (ValidarConexion(pConexion))
            {
                try
                {
                    TRegTipoJornada enlineaJornada = new TRegTipoJornada();
                    TEmpleado empleado = new TEmpleado(_Transaccion.Conexion);

                    TParametrosGenerales _parametroGeneral = new TParametrosGenerales(_Transaccion.Conexion);

                    // These locals hide the class fields of the same name, so the fields keep
                    // whatever an earlier call left in them.
                    TAccionPeriodicoEncabezado _AccionPeriodicoEncabezado = new TAccionPeriodicoEncabezado(_Transaccion.Conexion);
                    TAccionPeriodicoDetalle _AccionPeriodicoDetalle = new TAccionPeriodicoDetalle(_Transaccion.Conexion);
                    TDetalleAccion _DetalleAccion = new TDetalleAccion(_Transaccion.Conexion);

                    // Every write below runs inside this one transaction, so the whole batch
                    // across all selected employees commits or rolls back together.
                    _Transaccion.BeginTransaction();
                    //id de parametrosGenerales
                    _parametroGeneral.Cols.ID = Encabezado.Empresa;
                    _parametroGeneral.ListKey();

                    //filtro
                    ParamFilter filtro = new ParamFilter();
                    filtro.Empresa = Encabezado.Empresa;
                    filtro.TipoPlanilla = TipoPlanilla;
                    // "A", "D", "S" and "O" all copy the same four organizational values exactly
                    // as passed, for example "D" with Area 2 and Depto 5 sends 2 and 5 along with
                    // the given Seccion and Oficina. "E" restricts the filter to
                    // Encabezado.Empleado, and any other code leaves only Empresa and TipoPlanilla
                    // in the filter.
                    switch (FiltroPor)
                    {
                        case "A":
                        case "D":
                        case "S":
                        case "O":
                            filtro.Area = Area;
                            filtro.Depto = Depto;
                            filtro.Seccion = Seccion;
                            filtro.Oficina = Oficina;
                            break;
                        case "E":
                            filtro.Empleado = Encabezado.Empleado;
                            break;
                        default:
                            break;
                    }
                    // Only employees returned by ListarValidaCese are processed; if none match,
                    // or the listing fails, its message is returned and nothing is committed.
                    if (!empleado.ListarValidaCese(filtro)) { throw new Exception(empleado.MsgError); }

                    //aplicar cambios en aperiodico encabezado y detalle
                    foreach (var itemEmple in empleado.ColsList.OrderBy(x => x.Empleado))
                    {
                        // Employees are handled in ascending employee number. The same header
                        // object is refilled on every pass, so the values below are set again for
                        // each employee rather than carried over from the previous one.
                        _AccionPeriodicoEncabezado.Cols.Empresa = Encabezado.Empresa;
                        _AccionPeriodicoEncabezado.Cols.Empleado = itemEmple.Empleado;
                        _AccionPeriodicoEncabezado.Cols.Comentario = Encabezado.Comentario;
                        // Fecha is the time of this call, while Desde, Hasta and the day counts
                        // are taken unchanged from the template header.
                        _AccionPeriodicoEncabezado.Cols.Fecha = System.DateTime.Now;
                        _AccionPeriodicoEncabezado.Cols.Desde = Encabezado.Desde;
                        _AccionPeriodicoEncabezado.Cols.Hasta = Encabezado.Hasta;
                        _AccionPeriodicoEncabezado.Cols.DiasAAplicar = Encabezado.DiasAAplicar;
                        // DiasSaldo starts equal to the number of days applied.
                        _AccionPeriodicoEncabezado.Cols.DiasSaldo = Encabezado.DiasAAplicar;

                        _AccionPeriodicoEncabezado.Cols.Info_Desde = Encabezado.Info_Desde;
                        _AccionPeriodicoEncabezado.Cols.Info_Hasta = Encabezado.Info_Hasta;
                        // This is the balance left after this action. With DiasVac 12 and
                        // DiasAAplicar 5 it is 7; with DiasAAplicar 15 it is -3, because no check
                        // here stops the balance from going below zero.
                        _AccionPeriodicoEncabezado.Cols.CantPendienteVac = Convert.ToDouble(itemEmple.DiasVac - Encabezado.DiasAAplicar);
                        // Every header written by this method gets TipoAccion "VA", Tipo "-1" and
                        // Estado "A".
                        _AccionPeriodicoEncabezado.Cols.TipoAccion = "VA";
                        _AccionPeriodicoEncabezado.Cols.Tipo = "-1";

                        _AccionPeriodicoEncabezado.Cols.Usuario_Modifica = Encabezado.Usuario_Modifica;
                        _AccionPeriodicoEncabezado.Cols.Estado = "A";
                        // Guardar must succeed before the employee's balance and the detail rows
                        // are touched, and any detail written below uses the Numero found on the
                        // header object after this save.
                        if (!_AccionPeriodicoEncabezado.Guardar()) { throw new Exception(_AccionPeriodicoEncabezado.MsgError); }
                        //diasVac
                        empleado.cols.DiasVac = itemEmple.DiasVac - Encabezado.DiasAAplicar;
                        //el id del empleado
                        empleado.cols.Empleado = itemEmple.Empleado;
                        empleado.cols.Empresa = Encabezado.Empresa;
                        empleado.cols.Usuario_Modifica = Encabezado.Usuario_Modifica;
                        // The new balance uses the same subtraction as CantPendienteVac and is
                        // written after the header save. A failing balance update therefore also
                        // undoes that header through the rollback.
                        if (!empleado.ActualizarVacaciones()) { throw new Exception(empleado.MsgError); }

                        //eliminar todo lo que haya el detalle del empleado
                        if (!_AccionPeriodicoDetalle.Eliminar(Encabezado.Empresa, itemEmple.Empleado, _AccionPeriodicoEncabezado.Cols.Numero, 0))
                        {
                            throw new Exception(_AccionPeriodicoDetalle.MsgError);
                        }
                        //guardar en el detalle
                        foreach (var item in listaDetalle)
                        {
                            // Each template detail row is stamped with this employee's company and
                            // employee, the header's current Numero, IdDetalle 0 and the user
                            // before being saved. The same listaDetalle items are stamped again
                            // for the next employee, so every employee receives the same detail
                            // content apart from these keys.
                            _AccionPeriodicoDetalle.Cols = item;
                            _AccionPeriodicoDetalle.Cols.Empresa = Encabezado.Empresa;
                            _AccionPeriodicoDetalle.Cols.Empleado = itemEmple.Empleado;
                            _AccionPeriodicoDetalle.Cols.Numero = _AccionPeriodicoEncabezado.Cols.Numero;
                            _AccionPeriodicoDetalle.Cols.IdDetalle = 0;
                            _AccionPeriodicoDetalle.Cols.Usuario_Modifica = Encabezado.Usuario_Modifica;
                            if (!_AccionPeriodicoDetalle.Guardar())
                            {
                                throw new Exception(_AccionPeriodicoDetalle.MsgError);
                            }
                        }
                    }
                    // If ListarValidaCese succeeds with no rows, the loop does nothing and an
                    // empty transaction is committed, leaving resultado empty.
                    _Transaccion.Commit();
                    _Transaccion.Conexion.Close();
                }
                catch (Exception ex)
                {
                    // The rollback covers the headers, balances and details of every employee
                    // handled so far in this call. The message is both returned and logged.
                    _Transaccion.RollBack();
                    resultado = ex.Message;
                    Metodos.Save_Msg(this, ex.Message, "AccionPeriodicoEncabezado_AplicarVacaciones");
                }
            }
            else
            {
                resultado = "Conexión inválida";
            }
            return resultado;
        }

        /// <summary>
        /// Creates an incapacity action for one employee when Encabezado.Numero is 0, or updates
        /// the existing one otherwise. It optionally rebuilds the action's detail rows and sets the
        /// employee's incapacity flag from the action's type, all in one transaction. It returns an
        /// empty string on success, or the error text after rollback and logging. An invalid
        /// connection returns its message without opening a transaction.
        /// </summary>
        public string AccionPeriodicoEncabezado_AplicarIncapacidad(string pConexion, bool ModificarFecha, TRegAccionPeriodicoEncabezado Encabezado, List<TRegAccionPeriodicoDetalle> listaDetalle)
        {
            string resultado = "";
            if (ValidarConexion(pConexion))
            {
                try
                {
                    TEmpleado empleado = new TEmpleado(_Transaccion.Conexion);
                    TAccionPeriodicoEncabezado _AccionPeriodicoEncabezado = new TAccionPeriodicoEncabezado(_Transaccion.Conexion);
                    TAccionPeriodicoDetalle _AccionPeriodicoDetalle = new TAccionPeriodicoDetalle(_Transaccion.Conexion);
                    TDetalleAccion _DetalleAccion = new TDetalleAccion(_Transaccion.Conexion);
                    // This assigns the class field rather than a local, so after the call the
                    // field still holds the type loaded here.
                    _TipoIncapacidad = new TTipoIncapacidad(_Transaccion.Conexion);

                    _Transaccion.BeginTransaction();

                    //cargar empleado para mostrar en mensajes y poder cambiar la info
                    empleado.cols.Empresa = Encabezado.Empresa;
                    empleado.cols.Empleado = Encabezado.Empleado;
                    empleado.ListKey();
                    // Encabezado.Tipo holds the incapacity type id as text. int.Parse throws on a
                    // non-numeric value, which lands in the catch and rolls back before any write.
                    // The type is taken from the caller's Tipo even on an update that keeps the
                    // stored Tipo.
                    _TipoIncapacidad.Cols.id = int.Parse(Encabezado.Tipo);
                    _TipoIncapacidad.ListKey();

                    //si es insercion
                    if (Encabezado.Numero == 0)
                    {
                        // For a new action the caller's record is saved as given, except that
                        // Comentario is replaced by fixed text plus the employee's NombreCompleto
                        // and Fecha is set to now.
                        _AccionPeriodicoEncabezado.Cols = Encabezado;
                        _AccionPeriodicoEncabezado.Cols.Comentario = "Incapacidad del Empleado " + empleado.cols.NombreCompleto;
                        _AccionPeriodicoEncabezado.Cols.Fecha = System.DateTime.Now;

                        if (!_AccionPeriodicoEncabezado.Guardar()) { throw new Exception(_AccionPeriodicoEncabezado.MsgError); }
                    }
                    //si es modificar
                    else
                    {
                        // For an update the stored header is reloaded by key first. Fields not
                        // copied below therefore keep their stored values instead of taking those
                        // in Encabezado.
                        _AccionPeriodicoEncabezado.Cols.Empresa = Encabezado.Empresa;
                        _AccionPeriodicoEncabezado.Cols.Empleado = Encabezado.Empleado;
                        _AccionPeriodicoEncabezado.Cols.Numero = Encabezado.Numero;
                        _AccionPeriodicoEncabezado.ListKey();

                        //validar si es necesario actualizar los campos que afectan las capturas
                        if (ModificarFecha)
                        {
                            // Together with the lines that follow, this replaces Desde, Hasta,
                            // DiasAAplicar and Tipo, and resets DiasSaldo to DiasAAplicar, only
                            // when ModificarFecha is true.
                            _AccionPeriodicoEncabezado.Cols.Desde = Encabezado.Desde; 
                            _AccionPeriodicoEncabezado.Cols.Hasta = Encabezado.Hasta; 
                            _AccionPeriodicoEncabezado.Cols.DiasAAplicar = Encabezado.DiasAAplicar;
                            _AccionPeriodicoEncabezado.Cols.DiasSaldo = Encabezado.DiasAAplicar;
                            _AccionPeriodicoEncabezado.Cols.Tipo = Encabezado.Tipo;
                        }

                        // These informational fields, the payment amount per day and the user are
                        // overwritten on every update, whatever the value of ModificarFecha.
                        _AccionPeriodicoEncabezado.Cols.Info_Desde = Encabezado.Info_Desde;
                        _AccionPeriodicoEncabezado.Cols.Info_Hasta = Encabezado.Info_Hasta; 
                        _AccionPeriodicoEncabezado.Cols.Motivo = Encabezado.Motivo; 
                        _AccionPeriodicoEncabezado.Cols.MontoPagoDia = Encabezado.MontoPagoDia; 
                        _AccionPeriodicoEncabezado.Cols.Usuario_Modifica = Encabezado.Usuario_Modifica;
                        if (!_AccionPeriodicoEncabezado.Modificar()) { throw new Exception(_AccionPeriodicoEncabezado.MsgError); }
                    }

                    //si hay que modificar fecha
                    if (ModificarFecha)
                    {
                        //eliminar el detalle del encabezado
                        if (!_AccionPeriodicoDetalle.Eliminar(_AccionPeriodicoEncabezado.Cols.Empresa, _AccionPeriodicoEncabezado.Cols.Empleado, _AccionPeriodicoEncabezado.Cols.Numero, 0))
                        {
                            throw new Exception(_AccionPeriodicoDetalle.MsgError);
                        }
                        //guardar el detalle del encabezado
                        foreach (var item in listaDetalle)
                        {
                            // Detail rows are rebuilt only when ModificarFecha is true, including
                            // for a new header, so an insert with ModificarFecha false leaves the
                            // new action without detail rows. Each row takes the header's key and
                            // user, with Numero read after Guardar or ListKey, and IdDetalle 0.
                            _AccionPeriodicoDetalle.Cols = item;
                            _AccionPeriodicoDetalle.Cols.Empresa = _AccionPeriodicoEncabezado.Cols.Empresa;
                            _AccionPeriodicoDetalle.Cols.Empleado = _AccionPeriodicoEncabezado.Cols.Empleado;
                            _AccionPeriodicoDetalle.Cols.Numero = _AccionPeriodicoEncabezado.Cols.Numero;
                            _AccionPeriodicoDetalle.Cols.IdDetalle = 0;
                            _AccionPeriodicoDetalle.Cols.Usuario_Modifica = _AccionPeriodicoEncabezado.Cols.Usuario_Modifica;
                            if (!_AccionPeriodicoDetalle.Guardar())
                            {
                                throw new Exception(_AccionPeriodicoDetalle.MsgError);
                            }
                        }
                    }

                    //cambiar estado del empleado
                    if (_TipoIncapacidad.Cols.Tipo == "MAT")
                        empleado.cols.Incapacitado = "M";
                    else if (_TipoIncapacidad.Cols.Tipo == "INS")
                        empleado.cols.Incapacitado = "I";
                    else
                        empleado.cols.Incapacitado = "C";

                    // The flag set just above maps the type's Tipo "MAT" to "M", "INS" to "I" and
                    // any other value to "C". It is saved with the header's Usuario_Modifica,
                    // which on an update is the value copied from Encabezado.
                    empleado.cols.Usuario_Modifica = _AccionPeriodicoEncabezado.Cols.Usuario_Modifica;
                    if (!empleado.ActualizarIncapacidado()) { throw new Exception(empleado.MsgError); }

                    // Commit comes last, after the header, the detail and the employee flag are
                    // all written. A failed flag update therefore also discards the header and
                    // detail changes.
                    _Transaccion.Commit();
                    _Transaccion.Conexion.Close();
                }
                catch (Exception ex)
                {
                    // The rollback covers every write of this call, and the message is returned
                    // and logged under the method name.
                    _Transaccion.RollBack();
                    resultado = ex.Message;
                    Metodos.Save_Msg(this, ex.Message, "AccionPeriodicoEncabezado_AplicarIncapacidad");
                }
            }
            else
            {
                resultado = "Conexión inválida";
            }
            return resultado;
        }
        #endregion
    }
}
