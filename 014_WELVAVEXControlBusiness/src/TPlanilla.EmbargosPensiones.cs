/*
 * Exposes embargo/pension records and employee data, each call going through a data-access object
 * built on the shared _Transaccion connection. Each method checks pConexion with ValidarConexion
 * before calling into that object. Most methods first create a new TEmbargosPensiones or TEmpleado
 * on _Transaccion.Conexion and keep it in the class field of the same name. The combined saves
 * also create distribution and location helpers on that connection. Write methods open a
 * transaction, roll back on any failed step or exception, and commit and close the connection on
 * success. Errors come back as data: a message string, a record with MsgError set, or a sentinel
 * number, and exceptions are also logged through Metodos.Save_Msg.
 */
using System;
using System.Collections.Generic;
using WELVAVEX.AccesoTablas;
using WELVAVEX.Planillas;
using WELVAVEX.Mensajes;

namespace WELVAVEX.ControlBusiness
{
    public partial class TPlanilla : TControlBusiness
    {
        #region Embargos/Pensiones
        /// <summary>
        /// Returns the rows that TEmbargosPensiones.Listar loaded for pParam. When listing fails or
        /// the connection check fails, the list instead holds a single record whose only meaningful
        /// field is MsgError. Callers must therefore inspect MsgError on the first item rather than
        /// rely on the count alone.
        /// </summary>
        public List<TRegEmbargosPensiones> EmbargosPensiones_Listar(string pConexion, ParamFilter pParam)
        {
            List<TRegEmbargosPensiones> listEmbPen = new List<TRegEmbargosPensiones>();
            try
            {
                if (ValidarConexion(pConexion) == true)
                {
                    // A new TEmbargosPensiones is built for each call on _Transaccion.Conexion and
                    // stored in the shared field, replacing whatever an earlier call left there.
                    _EmbargosPensiones = new TEmbargosPensiones(_Transaccion.Conexion);
                    if (_EmbargosPensiones.Listar(pParam))
                    {
                        // ColsList is returned as is. An empty list here means Listar succeeded
                        // with no rows, which differs from the one-record error shape built below.
                        listEmbPen = _EmbargosPensiones.ColsList;
                    }
                    else
                    {
                        TRegEmbargosPensiones ec = new TRegEmbargosPensiones();
                        ec.MsgError = _EmbargosPensiones.MsgError;
                        listEmbPen.Add(ec);
                    }
                }
                else
                {
                    TRegEmbargosPensiones ec = new TRegEmbargosPensiones();
                    ec.MsgError = "Conexión inválida";
                    listEmbPen.Add(ec);
                }

                _Transaccion.Conexion.Close();
                return listEmbPen;
            }
            catch (Exception x)
            {
                _Transaccion.RollBack();
                TRegEmbargosPensiones ec = new TRegEmbargosPensiones();
                ec.MsgError = x.Message;
                listEmbPen.Add(ec);
                // The exception is logged under the method name and also folded into the returned
                // list as an error record, so nothing propagates to the caller.
                Metodos.Save_Msg(this, x.Message, "EmbargosPensiones_Listar ");
                return listEmbPen;
            }
        }

        /// <summary>
        /// Inserts pEmbargosPensiones inside a transaction and, after Guardar succeeds, returns
        /// Cols.Embargo as text. On failure it returns the data layer's MsgError, the
        /// invalid-connection text or the exception message, so callers tell success apart by the
        /// content of the string.
        /// </summary>
        public string EmbargosPensiones_Guardar(string pConexion, TRegEmbargosPensiones pEmbargosPensiones)
        {
            try
            {
                // The transaction is opened before the connection is validated, which is why the
                // invalid-connection branch below must roll back as well.
                _Transaccion.BeginTransaction();
                string sResultado = "";
                if (ValidarConexion(pConexion) == true)
                {
                    _EmbargosPensiones = new TEmbargosPensiones(_Transaccion.Conexion);
                    _EmbargosPensiones.Cols = pEmbargosPensiones;
                    if (_EmbargosPensiones.Guardar() == false)
                    {
                        _Transaccion.RollBack();
                        return sResultado = _EmbargosPensiones.MsgError;
                    }
                    sResultado = _EmbargosPensiones.Cols.Embargo.ToString();
                }
                else
                {
                    _Transaccion.RollBack();
                    return sResultado = "Conexión inválida";
                }

                // Commit and Close run only on this path; every early return above has already
                // rolled back.
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return sResultado;
            }
            catch (Exception x)
            {
                _Transaccion.RollBack();
                Metodos.Save_Msg(this, x.Message, "EmbargosPensiones_Guardar ");
                return x.Message;
            }
        }

        /// <summary>
        /// Updates the record in a transaction. Success is signalled by an empty string. Any
        /// non-empty result is error text from Modificar, from the connection check or from an
        /// exception.
        /// </summary>
        public string EmbargosPensiones_Modificar(string pConexion, TRegEmbargosPensiones pEmbargosPensiones)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string sResultado = "";
                if (ValidarConexion(pConexion) == true)
                {
                    _EmbargosPensiones = new TEmbargosPensiones(_Transaccion.Conexion);
                    _EmbargosPensiones.Cols = pEmbargosPensiones;
                    if (_EmbargosPensiones.Modificar() == false)
                    {
                        _Transaccion.RollBack();
                        return sResultado = _EmbargosPensiones.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return sResultado = "Conexión inválida";
                }

                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return sResultado;
            }
            catch (Exception x)
            {
                _Transaccion.RollBack();
                Metodos.Save_Msg(this, x.Message, "EmbargosPensiones_Modificar ");
                return x.Message;
            }
        }

        /// <summary>
        /// Applies the record in two steps inside one transaction. First the record is rewritten
        /// through Modificar with Estado set to A and the annulment fields cleared. Then
        /// AplicarEmbPen runs. Because both steps share the transaction, a failure in AplicarEmbPen
        /// also undoes the Modificar update. Returns an empty string on success.
        /// </summary>
        public string EmbargosPensiones_Aplicar(string pConexion, TRegEmbargosPensiones pEmbargosPensiones)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string sResultado = "";
                if (ValidarConexion(pConexion) == true)
                {
                    _EmbargosPensiones = new TEmbargosPensiones(_Transaccion.Conexion);
                    _EmbargosPensiones.Cols = pEmbargosPensiones;
                    // Forces Estado to A regardless of what the caller sent, and resets the
                    // annulment data to an empty comment, an empty user and the fixed FechaAnula
                    // written here. The changes go through Cols, which was just set from
                    // pEmbargosPensiones.
                    _EmbargosPensiones.Cols.Estado = "A"; _EmbargosPensiones.Cols.ComentarioAnula = ""; _EmbargosPensiones.Cols.UsuarioAnula = ""; _EmbargosPensiones.Cols.FechaAnula = new DateTime(1900, 1, 1);
                    if (_EmbargosPensiones.Modificar() == false)
                    {
                        _Transaccion.RollBack();
                        return sResultado = _EmbargosPensiones.MsgError;
                    }

                    // Cols is set again from the caller's record before the second step, so
                    // AplicarEmbPen receives pEmbargosPensiones through Cols rather than whatever
                    // Modificar may have left there.
                    _EmbargosPensiones.Cols = pEmbargosPensiones;
                    if (_EmbargosPensiones.AplicarEmbPen() == false)
                    {
                        _Transaccion.RollBack();
                        return sResultado = _EmbargosPensiones.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return sResultado = "Conexión inválida";
                }

                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return sResultado;
            }
            catch (Exception x)
            {
                _Transaccion.RollBack();
                Metodos.Save_Msg(this, x.Message, "EmbargosPensiones_Aplicar ");
                return x.Message;
            }
        }

        /// <summary>
        /// Deletes by key only. The three ids are written onto the Cols record that the new
        /// TEmbargosPensiones already holds, so no full record is needed. Returns an empty string
        /// on success, otherwise the error text.
        /// </summary>
        public string EmbargosPensiones_Eliminar(string pConexion, int pEmpresa, int pEmpleado, int pEmbargo)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string sResultado = "";
                if (ValidarConexion(pConexion) == true)
                {
                    _EmbargosPensiones = new TEmbargosPensiones(_Transaccion.Conexion);
                    _EmbargosPensiones.Cols.Empresa = pEmpresa; _EmbargosPensiones.Cols.Empleado = pEmpleado; _EmbargosPensiones.Cols.Embargo = pEmbargo;
                    if (_EmbargosPensiones.Eliminar() == false)
                    {
                        _Transaccion.RollBack();
                        return sResultado = _EmbargosPensiones.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return sResultado = "Conexión inválida";
                }

                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return sResultado;
            }
            catch (Exception x)
            {
                _Transaccion.RollBack();
                Metodos.Save_Msg(this, x.Message, "EmbargosPensiones_Eliminar ");
                return x.Message;
            }
        }

        /// <summary>
        /// Runs only the AplicarEmbPen step with pParametros, without the Modificar update that
        /// EmbargosPensiones_Aplicar performs first. It keeps the same transaction handling and
        /// returns an empty string on success.
        /// </summary>
        public string EmbargosPensiones_AplicarEmbPen(string pConexion, TRegEmbargosPensiones pParametros)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string sResultado = "";
                if (ValidarConexion(pConexion) == true)
                {
                    _EmbargosPensiones = new TEmbargosPensiones(_Transaccion.Conexion);
                    _EmbargosPensiones.Cols = pParametros;
                    if (_EmbargosPensiones.AplicarEmbPen() == false)
                    {
                        _Transaccion.RollBack();
                        return sResultado = _EmbargosPensiones.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return sResultado = "Conexión inválida";
                }

                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return sResultado;
            }
            catch (Exception x)
            {
                _Transaccion.RollBack();
                Metodos.Save_Msg(this, x.Message, "EmbargosPensiones_AplicarEmbPen ");
                return x.Message;
            }
        }
        #endregion

        #region "Datos del Empleado"
        /// <summary>
        /// Looks up one employee by Empresa and Empleado through ListKey and returns the filled
        /// cols record. If ListKey reports false, the empty TRegEmpleado created at the start is
        /// returned with no MsgError, so a missing employee is not reported as an error. Only an
        /// invalid connection or an exception sets MsgError.
        /// </summary>
        public TRegEmpleado Empleados_Consulta(string pConexion, Int32 pEmpresa, Int32 pEmpleado)
        {

            TRegEmpleado listEmpleado = new TRegEmpleado();
            try

            {
                _Empleado = new TEmpleado(_Transaccion.Conexion);
                if (ValidarConexion(pConexion) == true)
                {
                    _Empleado = new TEmpleado(_Transaccion.Conexion);
                    _Empleado.cols.Empresa = pEmpresa;
                    _Empleado.cols.Empleado = pEmpleado;
                    if (_Empleado.ListKey())
                    {
                        listEmpleado = _Empleado.cols;
                    }
                }
                else
                {
                    TRegEmpleado er = new TRegEmpleado(); er.MsgError = "Conexión inválida";
                    listEmpleado = er;
                }

                _Transaccion.Conexion.Close();
                return listEmpleado;
            }
            catch (Exception x)
            {
                // This read opens no transaction. The catch only puts the message on a new record
                // and logs it.
                TRegEmpleado er = new TRegEmpleado(); er.MsgError = x.Message;
                listEmpleado = er;
                Metodos.Save_Msg(this, x.Message, "Empleados_Consulta ");
                return listEmpleado;
            }
        }

        /// <summary>
        /// Returns whatever CantidadEmail computes for the Empresa, Empleado and email set on cols.
        /// An invalid connection and an exception both also yield 0, so a zero result cannot be
        /// told apart from a real zero count.
        /// </summary>
        public Int32 Empleados_ConsultaEmpleadoEmail(string pConexion, Int32 pEmpresa, Int32 pEmpleado, string pEmail)
        {
            Int32 Empleado = 0;
            try
            {
                if (ValidarConexion(pConexion) == true)
                {
                    _Empleado = new TEmpleado(_Transaccion.Conexion);
                    _Empleado.cols.Empresa = pEmpresa;
                    _Empleado.cols.Empleado = pEmpleado;
                    _Empleado.cols.email = pEmail;
                    Empleado = _Empleado.CantidadEmail();
                }
                else
                {
                    Empleado = 0;
                }

                _Transaccion.Conexion.Close();
                return Empleado;
            }
            catch (Exception x)
            {
                _Transaccion.RollBack();
                Empleado = 0;
                Metodos.Save_Msg(this, x.Message, "Empleados_ConsultaEmpleadoEmail");
                return Empleado;
            }
        }

        /// <summary>
        /// Returns the value ValidaJornadaDec computes for pParam, or -1 when the connection check
        /// fails or an exception is thrown. -1 is the only error signal, so callers must test for
        /// it before treating the result as a count.
        /// </summary>
        public Int32 Empleados_ValidaJornadaDec(string pConexion, ParamFilter pParam)
        {
            int icantidad = 0;
            try
            {
                if (ValidarConexion(pConexion) == true)
                {
                    _Empleado = new TEmpleado(_Transaccion.Conexion);
                    icantidad = _Empleado.ValidaJornadaDec(pParam);
                }
                else
                {
                    icantidad = -1;
                }

                _Transaccion.Conexion.Close();
                return icantidad;
            }
            catch (Exception x)
            {
                _Transaccion.RollBack();
                icantidad = -1;
                Metodos.Save_Msg(this, x.Message, "Empleados_ValidaJornadaDec");
                return icantidad;
            }
        }

        /// <summary>
        /// Uses the same list or single-error-record contract as EmbargosPensiones_Listar. SalBruto
        /// is copied from pParam onto the TEmpleado instance before Listar runs, so the caller must
        /// set it on pParam for the instance to carry it.
        /// </summary>
        public List<TRegEmpleado> Empleados_Listar(string pConexion, ParamFilter pParam)
        {
            List<TRegEmpleado> listEmpleado = new List<TRegEmpleado>();
            try
            {
                if (ValidarConexion(pConexion) == true)
                {
                    _Empleado = new TEmpleado(_Transaccion.Conexion);
                    _Empleado.SalBruto = pParam.SalBruto;
                    if (_Empleado.Listar(pParam))
                    {
                        listEmpleado = _Empleado.ColsList;
                    }
                    else
                    {
                        TRegEmpleado er = new TRegEmpleado();
                        er.MsgError = _Empleado.MsgError;
                        listEmpleado.Add(er);
                    }

                }
                else
                {
                    TRegEmpleado er = new TRegEmpleado(); er.MsgError = "Conexión inválida";
                    listEmpleado.Add(er);
                }

                _Transaccion.Conexion.Close();
                return listEmpleado;
            }
            catch (Exception x)
            {
                _Transaccion.RollBack();
                TRegEmpleado er = new TRegEmpleado(); er.MsgError = x.Message;
                listEmpleado.Add(er);
                Metodos.Save_Msg(this, x.Message, "Empleados_Listar ");
                return listEmpleado;
            }
        }

        /// <summary>
        /// Returns an empty string when Empleados_TieneEmpleadosUbicacionBorrar reports false, and
        /// the data layer's MsgError when it reports true, so a true result is turned into message
        /// text. Invalid connections and exceptions also return text, so every non-empty value
        /// carries a message.
        /// </summary>
        public string Empleados_TieneEmpleadosUbicacionBorrar(string pConexion, ParamFilter pParam)
        {
            string MsgError = "";
            try
            {
                if (ValidarConexion(pConexion) == true)
                {
                    _Empleado = new TEmpleado(_Transaccion.Conexion);

                    if (_Empleado.Empleados_TieneEmpleadosUbicacionBorrar(pParam))
                    {
                        return MsgError = _Empleado.MsgError;
                    }
                    else
                    {
                        MsgError = "";
                    }
                }
                else
                {
                    MsgError = "Conexión inválida";
                }

                _Transaccion.Conexion.Close();
                return MsgError;
            }
            catch (Exception x)
            {
                Metodos.Save_Msg(this, x.Message, "Empleados_TieneEmpleadosUbicacionBorrar");
                return x.Message;
            }
        }

        /// <summary>
        /// Unlike the neighbouring methods, this one does not create a new TEmpleado. It calls
        /// ListarActivosValidaTipoAccion on the _Empleado instance already held in the class field,
        /// so that field must have been assigned by an earlier call on this object.
        /// </summary>
        public List<TRegEmpleado> Empleados_ListarActivosValidaTipoAccion(string pConexion, Int32 Empresa, string TipoAccion)
        {
            List<TRegEmpleado> listEmpleado = new List<TRegEmpleado>();
            try
            {
                if (ValidarConexion(pConexion) == true)
                {
                    if (_Empleado.ListarActivosValidaTipoAccion(Empresa, TipoAccion))
                    {
                        listEmpleado = _Empleado.ColsList;
                    }
                    else
                    {
                        TRegEmpleado er = new TRegEmpleado();
                        er.MsgError = _Empleado.MsgError;
                        listEmpleado.Add(er);
                    }
                }
                else
                {
                    TRegEmpleado er = new TRegEmpleado(); er.MsgError = "Conexión inválida";
                    listEmpleado.Add(er);
                }

                _Transaccion.Conexion.Close();
                return listEmpleado;
            }
            catch (Exception x)
            {
                _Transaccion.RollBack();
                TRegEmpleado er = new TRegEmpleado(); er.MsgError = x.Message;
                listEmpleado.Add(er);
                Metodos.Save_Msg(this, x.Message, "Empleados_ListarActivosValidaTipoAccion");
                return listEmpleado;
            }
        }

        /// <summary>
        /// Lists the rows that ListarValidaCese returns for pParam. On failure it returns one
        /// record carrying MsgError instead.
        /// </summary>
        public List<TRegEmpleado> Empleados_ListarValidaCese(string pConexion, ParamFilter pParam)
        {
            List<TRegEmpleado> listEmpleado = new List<TRegEmpleado>();
            try
            {
                if (ValidarConexion(pConexion) == true)
                {
                    _Empleado = new TEmpleado(_Transaccion.Conexion);
                    if (_Empleado.ListarValidaCese(pParam))
                    {
                        listEmpleado = _Empleado.ColsList;
                    }
                    else
                    {
                        TRegEmpleado er = new TRegEmpleado();
                        er.MsgError = _Empleado.MsgError;
                        listEmpleado.Add(er);
                    }
                }
                else
                {
                    TRegEmpleado er = new TRegEmpleado(); er.MsgError = "Conexión inválida";
                    listEmpleado.Add(er);
                }

                _Transaccion.Conexion.Close();
                return listEmpleado;
            }
            catch (Exception x)
            {
                _Transaccion.RollBack();
                TRegEmpleado er = new TRegEmpleado(); er.MsgError = x.Message;
                listEmpleado.Add(er);
                Metodos.Save_Msg(this, x.Message, "Empleados_ListarValidaCese");
                return listEmpleado;
            }
        }

        /// <summary>
        /// Lists employees through ListaEmpleadosPorJefeConUbicacion for pParam. A failure or an
        /// invalid connection produces a single record with MsgError set.
        /// </summary>
        public List<TRegEmpleado> Empleados_ListarPorJefeConUbicacion(string pConexion, ParamFilter pParam)
        {
            List<TRegEmpleado> listEmpleado = new List<TRegEmpleado>();
            try
            {
                if (ValidarConexion(pConexion) == true)
                {
                    _Empleado = new TEmpleado(_Transaccion.Conexion);
                    if (_Empleado.ListaEmpleadosPorJefeConUbicacion(pParam))
                    {
                        listEmpleado = _Empleado.ColsList;
                    }
                    else
                    {
                        TRegEmpleado er = new TRegEmpleado();
                        er.MsgError = _Empleado.MsgError;
                        listEmpleado.Add(er);
                    }

                }
                else
                {
                    TRegEmpleado er = new TRegEmpleado(); er.MsgError = "Conexión inválida";
                    listEmpleado.Add(er);
                }

                _Transaccion.Conexion.Close();
                return listEmpleado;
            }
            catch (Exception x)
            {
                _Transaccion.RollBack();
                TRegEmpleado er = new TRegEmpleado(); er.MsgError = x.Message;
                listEmpleado.Add(er);
                Metodos.Save_Msg(this, x.Message, "Empleados_Listar ");
                return listEmpleado;
            }
        }

        /// <summary>
        /// Like Empleados_Listar, copies pParam.SalBruto onto the TEmpleado before calling
        /// ListarEnvioCorreo, then returns either its rows or one error record.
        /// </summary>
        public List<TRegEmpleado> Empleados_ListarEnvioCorreo(string pConexion, ParamFilter pParam)
        {
            List<TRegEmpleado> listEmpleado = new List<TRegEmpleado>();
            try
            {
                if (ValidarConexion(pConexion) == true)
                {
                    _Empleado = new TEmpleado(_Transaccion.Conexion);
                    _Empleado.SalBruto = pParam.SalBruto;
                    if (_Empleado.ListarEnvioCorreo(pParam))
                    {
                        listEmpleado = _Empleado.ColsList;
                    }
                    else
                    {
                        TRegEmpleado er = new TRegEmpleado();
                        er.MsgError = _Empleado.MsgError;
                        listEmpleado.Add(er);
                    }

                }
                else
                {
                    TRegEmpleado er = new TRegEmpleado(); er.MsgError = "Conexión inválida";
                    listEmpleado.Add(er);
                }

                _Transaccion.Conexion.Close();

                return listEmpleado;
            }
            catch (Exception x)
            {
                _Transaccion.RollBack();
                TRegEmpleado er = new TRegEmpleado(); er.MsgError = x.Message;
                listEmpleado.Add(er);
                Metodos.Save_Msg(this, x.Message, "Empleados_ListarEnvioCorreo ");
                return listEmpleado;
            }
        }

        /// <summary>
        /// Inserts the employee and, after Guardar succeeds, returns cols.Empleado as text. Errors
        /// return the message text instead.
        /// </summary>
        public string Empleados_Guardar(string pConexion, TRegEmpleado pEmpleados)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string sResultado = "";
                if (ValidarConexion(pConexion) == true)
                {
                    _Empleado = new TEmpleado(_Transaccion.Conexion);
                    _Empleado.cols = pEmpleados;
                    if (_Empleado.Guardar() == false)
                    {
                        _Transaccion.RollBack();
                        return sResultado = _Empleado.MsgError;
                    }
                    sResultado = _Empleado.cols.Empleado.ToString();
                }
                else
                {
                    _Transaccion.RollBack();
                    return sResultado = "Conexión inválida";
                }

                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return sResultado;
            }
            catch (Exception x)
            {
                _Transaccion.RollBack();
                Metodos.Save_Msg(this, x.Message, "Empleados_Guardar ");
                return x.Message;
            }
        }

        /// <summary>
        /// Saves an employee together with its distribution and location rows in one transaction.
        /// After Guardar, the existing child rows for that Empresa and Empleado are removed with
        /// Eliminar(true). Each incoming row is then stamped with the employee number from cols and
        /// inserted. Any failure rolls back everything, including the employee insert, and returns
        /// that step's MsgError. Success returns the employee number as text.
        /// </summary>
        public string EmpleadoDistUbi_Guardar(string pConexion, TRegEmpleado pEmpleados, List<TRegEmpleadosDistribucion> pEmpleadosD, List<TRegEmpleadosUbicacion> pEmpleadosU)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string sResultado = "";
                if (ValidarConexion(pConexion) == true)
                {
                    _Empleado = new TEmpleado(_Transaccion.Conexion);
                    _Empleado.cols = pEmpleados;

                    // Both helpers are created on the same _Transaccion connection, so their
                    // deletes and inserts join the employee's transaction.
                    _EmpleadosDistribucion = new TEmpleadosDistribucion(_Transaccion.Conexion);
                    _EmpleadosUbicacion = new TEmpleadosUbicacion(_Transaccion.Conexion);

                    if (_Empleado.Guardar() == false)
                    {
                        _Transaccion.RollBack();
                        return sResultado = _Empleado.MsgError;
                    }

                    _EmpleadosDistribucion.Cols.Empresa = pEmpleados.Empresa;
                    // The key is taken from cols after Guardar, not from pEmpleados, so the child
                    // rows use whatever employee number Guardar left in cols.
                    _EmpleadosDistribucion.Cols.Empleado = _Empleado.cols.Empleado;
                    // Existing rows for the key are removed through Eliminar(true) before the list
                    // is inserted. An empty pEmpleadosD therefore results in the delete alone.
                    if (_EmpleadosDistribucion.Eliminar(true) == true)
                    {
                        foreach (TRegEmpleadosDistribucion dc in pEmpleadosD)
                        {
                            // Each incoming row is changed in place: its Empleado and
                            // Usuario_Modifica are overwritten. The caller's list objects
                            // therefore carry the saved employee number afterwards.
                            dc.Empleado = _Empleado.cols.Empleado;
                            dc.Usuario_Modifica = _Empleado.cols.Usuario_Modifica;
                            _EmpleadosDistribucion.Cols = dc;
                            if (_EmpleadosDistribucion.Guardar() == false)
                            {
                                _Transaccion.RollBack();
                                return sResultado = _EmpleadosDistribucion.MsgError;
                            }
                        }
                    }
                    else
                    {
                        _Transaccion.RollBack();
                        return sResultado = _EmpleadosDistribucion.MsgError;
                    }

                    // Locations go through the same delete-then-insert sequence, and it runs only
                    // after all distribution rows were saved. A failure here also rolls back the
                    // distribution changes and the employee insert.
                    _EmpleadosUbicacion.Cols.Empresa = pEmpleados.Empresa;
                    _EmpleadosUbicacion.Cols.Empleado = _Empleado.cols.Empleado;
                    if (_EmpleadosUbicacion.Eliminar(true) == true)
                    {
                        foreach (TRegEmpleadosUbicacion dc in pEmpleadosU)
                        {
                            dc.Empleado = _Empleado.cols.Empleado;
                            dc.Usuario_Modifica = _Empleado.cols.Usuario_Modifica;
                            _EmpleadosUbicacion.Cols = dc;
                            if (_EmpleadosUbicacion.Guardar() == false)
                            {
                                _Transaccion.RollBack();
                                return sResultado = _EmpleadosUbicacion.MsgError;
                            }
                        }
                    }
                    else
                    {
                        _Transaccion.RollBack();
                        return sResultado = _EmpleadosUbicacion.MsgError;
                    }

                    sResultado = _Empleado.cols.Empleado.ToString();
                }
                else
                {
                    _Transaccion.RollBack();
                    return sResultado = "Conexión inválida";
                }

                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return sResultado;
            }
            catch (Exception x)
            {
                _Transaccion.RollBack();
                Metodos.Save_Msg(this, x.Message, "Empleados_Guardar ");
                return x.Message;
            }
        }

        /// <summary>
        /// Update counterpart of EmpleadoDistUbi_Guardar. Modificar takes the place of the employee
        /// insert. The child rows are replaced with the same delete-then-insert steps, keyed on
        /// pEmpleados.Empresa and pEmpleados.Empleado. Returns an empty string on success.
        /// </summary>
        public string EmpleadoDistUbi_Modificar(string pConexion, TRegEmpleado pEmpleados, List<TRegEmpleadosDistribucion> pEmpleadosD, List<TRegEmpleadosUbicacion> pEmpleadosU)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string sResultado = "";
                if (ValidarConexion(pConexion) == true)
                {
                    _Empleado = new TEmpleado(_Transaccion.Conexion);
                    _Empleado.cols = pEmpleados;
                    _EmpleadosDistribucion = new TEmpleadosDistribucion(_Transaccion.Conexion);
                    _EmpleadosUbicacion = new TEmpleadosUbicacion(_Transaccion.Conexion);

                    if (_Empleado.Modificar() == false)
                    {
                        _Transaccion.RollBack();
                        return sResultado = _Empleado.MsgError;
                    }

                    _EmpleadosDistribucion.Cols.Empresa = pEmpleados.Empresa;
                    _EmpleadosDistribucion.Cols.Empleado = pEmpleados.Empleado;
                    if (_EmpleadosDistribucion.Eliminar(true) == true)
                    {
                        foreach (TRegEmpleadosDistribucion dc in pEmpleadosD)
                        {
                            // Only Usuario_Modifica is stamped here. Each row's Empleado is left
                            // as the caller sent it, so the rows must already hold the employee
                            // number.
                            dc.Usuario_Modifica = _Empleado.cols.Usuario_Modifica;
                            _EmpleadosDistribucion.Cols = dc;
                            if (_EmpleadosDistribucion.Guardar() == false)
                            {
                                _Transaccion.RollBack();
                                return sResultado = _EmpleadosDistribucion.MsgError;
                            }
                        }
                    }
                    else
                    {
                        _Transaccion.RollBack();
                        return sResultado = _EmpleadosDistribucion.MsgError;
                    }

                    _EmpleadosUbicacion.Cols.Empresa = pEmpleados.Empresa;
                    _EmpleadosUbicacion.Cols.Empleado = pEmpleados.Empleado;
                    if (_EmpleadosUbicacion.Eliminar(true) == true)
                    {
                        foreach (TRegEmpleadosUbicacion dc in pEmpleadosU)
                        {
                            // As with distribution rows, location rows must arrive already
                            // carrying the employee number, since only Usuario_Modifica is
                            // overwritten.
                            dc.Usuario_Modifica = _Empleado.cols.Usuario_Modifica;
                            _EmpleadosUbicacion.Cols = dc;
                            if (_EmpleadosUbicacion.Guardar() == false)
                            {
                                _Transaccion.RollBack();
                                return sResultado = _EmpleadosUbicacion.MsgError;
                            }
                        }
                    }
                    else
                    {
                        _Transaccion.RollBack();
                        return sResultado = _EmpleadosUbicacion.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return sResultado = "Conexión inválida";
                }

                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return sResultado;
            }
            catch (Exception x)
            {
                _Transaccion.RollBack();
                Metodos.Save_Msg(this, x.Message, "Empleados_Modificar ");
                return x.Message;
            }
        }

        /// <summary>
        /// Updates the employee record. Returns an empty string on success, otherwise the error
        /// text.
        /// </summary>
        public string Empleados_Modificar(string pConexion, TRegEmpleado pEmpleados)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string sResultado = "";
                if (ValidarConexion(pConexion) == true)
                {
                    _Empleado = new TEmpleado(_Transaccion.Conexion);
                    _Empleado.cols = pEmpleados;
                    if (_Empleado.Modificar() == false)
                    {
                        _Transaccion.RollBack();
                        return sResultado = _Empleado.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return sResultado = "Conexión inválida";
                }

                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return sResultado;
            }
            catch (Exception x)
            {
                _Transaccion.RollBack();
                Metodos.Save_Msg(this, x.Message, "Empleados_Modificar ");
                return x.Message;
            }
        }

        /// <summary>
        /// Makes sure the employee's photo has a copy under pUbicacion and records its relative
        /// path. When UbicacionFotos is empty nothing is done and an empty transaction commits. The
        /// returned object is pEmpleado itself, updated with RHUbicacionFotos, FechaFotoRH and
        /// MsgError.
        /// </summary>
        public TRegEmpleado Empleado_Foto(string pConexion, TRegEmpleado pEmpleado, string pUbicacion)
        {
            string MsgError = "";
            try
            {
                _Transaccion.BeginTransaction();

                if (ValidarConexion(pConexion) == true)
                {
                    // A local TEmpleado is declared here and hides the class field, so this method
                    // leaves the field _Empleado untouched.
                    WELVAVEX.Planillas.TEmpleado _Empleado = new TEmpleado(_Transaccion.Conexion);
                    if (pEmpleado.UbicacionFotos != "")
                    {
                        // The stored copy is kept only when FechaFoto is not later than
                        // FechaFotoRH. A newer source photo clears RHUbicacionFotos, which
                        // triggers a fresh copy below. For example, a FechaFoto one day after
                        // FechaFotoRH empties the path and the file is copied again.
                        pEmpleado.RHUbicacionFotos = pEmpleado.FechaFoto <= pEmpleado.FechaFotoRH ? pEmpleado.RHUbicacionFotos : "";
                        if (pEmpleado.RHUbicacionFotos == "")
                        {
                            string destino = pUbicacion;
                            // Builds pUbicacion\Fotos\<Empresa> one level at a time, creating each
                            // directory if it is missing.
                            destino = System.IO.Path.Combine(destino, @"Fotos");
                            if (!System.IO.Directory.Exists(destino))
                            {
                                System.IO.Directory.CreateDirectory(destino);
                            }
                            destino = System.IO.Path.Combine(destino, pEmpleado.Empresa.ToString());
                            if (!System.IO.Directory.Exists(destino))
                            {
                                System.IO.Directory.CreateDirectory(destino);
                            }
                            // The file keeps its original name. File.Copy with overwrite set to
                            // true replaces any earlier file of the same name for that company.
                            destino = System.IO.Path.Combine(destino, System.IO.Path.GetFileName(pEmpleado.UbicacionFotos));

                            System.IO.File.Copy(pEmpleado.UbicacionFotos, destino, true);

                            _Empleado.cols.Empresa = pEmpleado.Empresa;
                            _Empleado.cols.Empleado = pEmpleado.Empleado;
                            // The stored path is made relative: every occurrence of pUbicacion is
                            // removed and backslashes become forward slashes. With pUbicacion
                            // C:\Web, Empresa 3 and source C:\tmp\a.jpg, destino is
                            // C:\Web\Fotos\3\a.jpg and the saved value is /Fotos/3/a.jpg. If
                            // pUbicacion ends with a separator, the result has no leading slash.
                            _Empleado.cols.RHUbicacionFotos = destino.Replace(pUbicacion, "").Replace(@"\", @"/");
                            _Empleado.RHFoto_Actualiza();

                            // FechaFotoRH is set to the current time, so a later call with the
                            // same FechaFoto keeps the copy instead of repeating it.
                            pEmpleado.FechaFotoRH = DateTime.Now;
                            pEmpleado.RHUbicacionFotos = _Empleado.cols.RHUbicacionFotos;
                        }
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    pEmpleado.MsgError = "Conexión inválida";
                    return pEmpleado;
                }

                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                // The local MsgError never changes from its initial empty value, so a successful
                // run always clears pEmpleado.MsgError.
                pEmpleado.MsgError = MsgError;
                return pEmpleado;
            }
            catch (Exception x)
            {
                _Transaccion.RollBack();
                Metodos.Save_Msg(this, x.Message, "Empleados_Modificar ");
                pEmpleado.MsgError = x.Message;
                return pEmpleado;
            }
        }

        /// <summary>
        /// Calls CambiarEstado for the record. Returns the employee number from cols as text on
        /// success, or the error text.
        /// </summary>
        public string Empleados_CambiarEstado(string pConexion, TRegEmpleado pEmpleados)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string sResultado = "";
                if (ValidarConexion(pConexion) == true)
                {
                    _Empleado = new TEmpleado(_Transaccion.Conexion);
                    _Empleado.cols = pEmpleados;
                    if (_Empleado.CambiarEstado() == false)
                    {
                        _Transaccion.RollBack();
                        return sResultado = _Empleado.MsgError;
                    }
                    sResultado = _Empleado.cols.Empleado.ToString();
                }
                else
                {
                    _Transaccion.RollBack();
                    return sResultado = "Conexión inválida";
                }

                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return sResultado;
            }
            catch (Exception x)
            {
                _Transaccion.RollBack();
                Metodos.Save_Msg(this, x.Message, "Empleados_CambiarEstado");
                return x.Message;
            }
        }

        /// <summary>
        /// Uses the same contract as Empleados_CambiarEstado, but calls CambiarEstadoPreliquidado
        /// and returns the employee number on success.
        /// </summary>
        public string Empleados_CambiarEstadoPreLiquidado(string pConexion, TRegEmpleado pEmpleados)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string sResultado = "";
                if (ValidarConexion(pConexion) == true)
                {
                    _Empleado = new TEmpleado(_Transaccion.Conexion);
                    _Empleado.cols = pEmpleados;
                    if (_Empleado.CambiarEstadoPreliquidado() == false)
                    {
                        _Transaccion.RollBack();
                        return sResultado = _Empleado.MsgError;
                    }
                    sResultado = _Empleado.cols.Empleado.ToString();
                }
                else
                {
                    _Transaccion.RollBack();
                    return sResultado = "Conexión inválida";
                }

                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return sResultado;
            }
            catch (Exception x)
            {
                _Transaccion.RollBack();
                Metodos.Save_Msg(this, x.Message, "Empleados_CambiarEstadoPreLiquidado");
                return x.Message;
            }
        }
        #endregion
    }
}
