/*
 * Business operations over one shared transaction object (_Transaccion) cover three areas:
 * deleting report formats, maintaining holiday exceptions, and querying, writing and annulling
 * personnel actions. Each method first checks the connection name with ValidarConexion, then
 * builds a table object over _Transaccion.Conexion, sets its key or record columns and runs a
 * single data operation. Write methods open a transaction before that check, roll back at the
 * first failure and return its MsgError, and on success commit, close the connection and return
 * either an empty string or a generated key. Read methods return records, lists or null. Errors
 * come back as strings or MsgError fields rather than exceptions, and caught exceptions are also
 * logged through Metodos.Save_Msg. Annulment is split in two: AccionPersonal_Anular owns the
 * transaction and the commit decision, and the routines it calls only run steps inside that
 * transaction.
 */
using System;
using System.Collections.Generic;
using WELVAVEX.RH;
using WELVAVEX.Planillas;
using WELVAVEX.AccesoTablas;
using WELVAVEX.Mensajes;

namespace WELVAVEX.ControlBusiness
{
    #pragma warning disable CS1591
    public partial class TPlanilla : TControlBusiness
    {
        /// <summary>
        /// Removes a report format by company and id in one transaction, detail rows first and
        /// header second, so the header is only touched once its details are gone. Returns an empty
        /// string on success, otherwise the first failure message or the exception text.
        /// </summary>
        public string EncabezadoFormatoReporte_Eliminar(string pConexion, int pEmpresa, int pId)
        {

            try
            {
                // The transaction starts before the connection is validated, so every early exit
                // below, including the invalid-connection branch, has to roll back explicitly.
                _Transaccion.BeginTransaction();
                string vMensaje = "";
                if(ValidarConexion(pConexion))
                {
                    // _DetalleFormatoReporte and _EncabezadoFormatoReporte are instance fields, so
                    // each call replaces whatever object a previous call left in them.
                    _DetalleFormatoReporte = new TDetalleFormatoReporte(_Transaccion.Conexion);
                    _DetalleFormatoReporte.Cols.Empresa = pEmpresa;
                    _DetalleFormatoReporte.Cols.Id = pId;
                    // If the detail delete fails, the method returns at once, the header is never
                    // deleted and the rollback undoes any partial work. The pattern return
                    // vMensaje = ... assigns and returns in one step.
                    if(!_DetalleFormatoReporte.Eliminar())
                    {
                        _Transaccion.RollBack();
                        return vMensaje = _DetalleFormatoReporte.MsgError;
                    }

                    _EncabezadoFormatoReporte = new TEncabezadoFormatoReporte(_Transaccion.Conexion);
                    _EncabezadoFormatoReporte.Cols.Empresa = pEmpresa;
                    _EncabezadoFormatoReporte.Cols.Id = pId;
                    // A header failure here also rolls back the detail deletion above, because
                    // both ran on the same transaction connection.
                    if(!_EncabezadoFormatoReporte.Eliminar())
                    {
                        _Transaccion.RollBack();
                        return vMensaje = _EncabezadoFormatoReporte.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return vMensaje = "Conexión inválida";
                }
                // The commit makes both deletions permanent together. Only then is the connection
                // closed and the empty message returned.
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return vMensaje;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                // The exception is logged with the method label, and its text becomes the return
                // value, so callers treat any non-empty string as failure.
                Metodos.Save_Msg(this, ex.Message, "EncabezadoFormatoReporte_Eliminar ");
                return ex.Message;
            }
        }

        /// <summary>
        /// Read-only lookup of one holiday exception, keyed by company, day and month, with no
        /// transaction. If ListKey finds the row, its Cols record is returned. If ListKey returns
        /// false, a new record with default values is returned instead. An invalid connection or an
        /// exception yields a record whose MsgError holds the reason, so callers must check
        /// MsgError rather than null.
        /// </summary>
        public TRegExcepcionesFeriados ExcepcionesFeriados_Consulta(string pConexion, int pEmpresa, int pDia, int pMes)
        {
            TRegExcepcionesFeriados vExcepcionesFeriados = new TRegExcepcionesFeriados();
            try
            {
                _ExcepcionesFeriados = new TExcepcionesFeriados(_Transaccion.Conexion);
                if(ValidarConexion(pConexion))
                {
                    _ExcepcionesFeriados = new TExcepcionesFeriados(_Transaccion.Conexion);
                    // The three key columns must be set before ListKey, which looks the row up by
                    // them and fills Cols on success.
                    _ExcepcionesFeriados.Cols.Empresa = pEmpresa;
                    _ExcepcionesFeriados.Cols.Dia = pDia;
                    _ExcepcionesFeriados.Cols.Mes = pMes;
                    if(_ExcepcionesFeriados.ListKey())
                    {
                        vExcepcionesFeriados = _ExcepcionesFeriados.Cols;
                    }

                }
                else
                {
                    // Error results are shaped like data records, with only MsgError filled in.
                    vExcepcionesFeriados = new TRegExcepcionesFeriados { MsgError = "Conexión inválida" };
                }
                _Transaccion.Conexion.Close();
                return vExcepcionesFeriados;
            }
            catch (Exception ex)
            {
                // The exception text is returned inside the record, and no rollback is attempted
                // on this path.
                vExcepcionesFeriados = new TRegExcepcionesFeriados { MsgError = ex.Message };
                Metodos.Save_Msg(this, ex.Message, "ExcepcionesFeriados_Consulta ");
                return vExcepcionesFeriados;
            }
        }

        /// <summary>
        /// Returns the holiday exceptions selected by pParam. On a failed Listar, an invalid
        /// connection or an exception, the list instead holds a single record whose MsgError
        /// carries the reason. A one-element list can therefore be an error, and callers must
        /// inspect MsgError on its item.
        /// </summary>
        public List<TRegExcepcionesFeriados> ExcepcionesFeriados_Listar(string pConexion, ParamFilter pParam)
        {
            var lExcepcionesFeriados = new List<TRegExcepcionesFeriados>();
            try
            {
                if(ValidarConexion(pConexion))
                {
                    _ExcepcionesFeriados = new TExcepcionesFeriados(_Transaccion.Conexion);
                    if(_ExcepcionesFeriados.Listar(pParam))
                    {
                        // The list produced by Listar replaces the empty list created at the
                        // start.
                        lExcepcionesFeriados = _ExcepcionesFeriados.ColsList;
                    }
                    else
                    {
                        // Listar returning false is always reported as an error item, even if its
                        // MsgError is blank.
                        lExcepcionesFeriados.Add(new TRegExcepcionesFeriados() { MsgError = _ExcepcionesFeriados.MsgError });
                    }
                }
                else
                {
                    lExcepcionesFeriados.Add(new TRegExcepcionesFeriados() { MsgError = "Conexión inválida" });
                }
                _Transaccion.Conexion.Close();
                return lExcepcionesFeriados;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                lExcepcionesFeriados.Add(new TRegExcepcionesFeriados() { MsgError = ex.Message });
                Metodos.Save_Msg(this, ex.Message, "ExcepcionesFeriados_Listar ");
                return lExcepcionesFeriados;
            }
        }

        /// <summary>
        /// Inserts a holiday exception in its own transaction. On success it returns Cols.Dia as
        /// text; for example, a record for day 25 returns "25". Failures return MsgError, "Conexión
        /// inválida" or exception text, so success cannot be told apart from failure just by
        /// checking for an empty string.
        /// </summary>
        public string ExcepcionesFeriados_Guardar(string pConexion, TRegExcepcionesFeriados pExcepcionesFeriados)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string vMensaje = "";
                if(ValidarConexion(pConexion))
                {
                    _ExcepcionesFeriados = new TExcepcionesFeriados(_Transaccion.Conexion);
                    // The caller's record becomes Cols, and Guardar persists whatever columns it
                    // holds.
                    _ExcepcionesFeriados.Cols = pExcepcionesFeriados;
                    if(!_ExcepcionesFeriados.Guardar())
                    {
                        _Transaccion.RollBack();
                        return vMensaje = _ExcepcionesFeriados.MsgError;
                    }
                    // Dia is read after Guardar, so any value Guardar wrote back into Cols is what
                    // gets returned.
                    vMensaje = _ExcepcionesFeriados.Cols.Dia.ToString();
                }
                else
                {
                    _Transaccion.RollBack();
                    return vMensaje = "Conexión inválida";
                }
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return vMensaje;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                Metodos.Save_Msg(this, ex.Message, "ExcepcionesFeriados_Guardar ");
                return ex.Message;
            }
        }

        /// <summary>
        /// Updates a holiday exception from the full record passed in. Returns an empty string on
        /// success, otherwise the rollback reason or the exception text.
        /// </summary>
        public string ExcepcionesFeriados_Modificar(string pConexion, TRegExcepcionesFeriados pExcepcionesFeriados)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string vMensaje = "";
                if(ValidarConexion(pConexion))
                {
                    _ExcepcionesFeriados = new TExcepcionesFeriados(_Transaccion.Conexion);
                    _ExcepcionesFeriados.Cols = pExcepcionesFeriados;
                    if(!_ExcepcionesFeriados.Modificar())
                    {
                        _Transaccion.RollBack();
                        return vMensaje = _ExcepcionesFeriados.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return vMensaje = "Conexión inválida";
                }
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return vMensaje;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                Metodos.Save_Msg(this, ex.Message, "ExcepcionesFeriados_Modificar ");
                return ex.Message;
            }
        }

        /// <summary>
        /// Deletes one holiday exception by its composite key of company, day and month. Returns an
        /// empty string when the delete commits.
        /// </summary>
        public string ExcepcionesFeriados_Eliminar(string pConexion, int pEmpresa, int pDia, int pMes)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string vMensaje = "";
                if(ValidarConexion(pConexion))
                {
                    // Only the key columns are set, because Eliminar needs nothing else from Cols
                    // here.
                    _ExcepcionesFeriados = new TExcepcionesFeriados(_Transaccion.Conexion);
                    _ExcepcionesFeriados.Cols.Empresa = pEmpresa;
                    _ExcepcionesFeriados.Cols.Dia = pDia;
                    _ExcepcionesFeriados.Cols.Mes = pMes;
                    if(!_ExcepcionesFeriados.Eliminar())
                    {
                        _Transaccion.RollBack();
                        return vMensaje = _ExcepcionesFeriados.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return vMensaje = "Conexión inválida";
                }
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return vMensaje;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                Metodos.Save_Msg(this, ex.Message, "ExcepcionesFeriados_Eliminar ");
                return ex.Message;
            }
        }

        /// <summary>
        /// Returns the company-level personnel-action settings that getAccionPersonalEmpresa reads
        /// for empresa_id, or null when the connection name is rejected. There is no try/catch, so
        /// exceptions reach the caller.
        /// </summary>
        public TRegParametrosExpediente Consulta_AccionesPersonalEmpresa(string pConexion, int empresa_id)
        {
            if(ValidarConexion(pConexion))
            {
                TAccionPersonal lAccPer = new TAccionPersonal(_Transaccion.Conexion);
                return lAccPer.getAccionPersonalEmpresa(empresa_id);
            }
            else return null;
        }

        /// <summary>
        /// Query-style methods from here on share one pattern: validate the connection, let a
        /// TAccionPersonal method fill its ListaAcciones, and return that list, or null for an
        /// invalid connection. The list created first is replaced by ListaAcciones. The date bounds
        /// here are passed on as strings unchanged.
        /// </summary>
        public List<TRegAccionPersonal> Consulta_AccionesPersonal(string pConexion, int pEmpresa, int pEmpleado, string pTipo, string pDesde, string pHasta)
        {
            if(ValidarConexion(pConexion))
            {
                List<TRegAccionPersonal> lista1 = new List<TRegAccionPersonal>();
                TAccionPersonal lAccPer = new TAccionPersonal(_Transaccion.Conexion);
                lAccPer.getAccionPersonal(pEmpresa, pEmpleado, pTipo, pDesde, pHasta);
                lista1 = lAccPer.ListaAcciones;
                return lista1;
            }
            else
            {
                return null;
            }
                
        }

        /// <summary>
        /// Filters actions by company, a string of action types, month, year and a single-character
        /// state, all forwarded to getAccionPersonalPorTipo.
        /// </summary>
        public List<TRegAccionPersonal> Consulta_AccionPersonalPorTipo(string pConexion, int pEmpresa, string pTipos, int pMes, int pAno, char pEstado)
        {
            if (ValidarConexion(pConexion))
            {
                List<TRegAccionPersonal> lista1 = new List<TRegAccionPersonal>();
                TAccionPersonal lAccPer = new TAccionPersonal(_Transaccion.Conexion);
                lAccPer.getAccionPersonalPorTipo(pEmpresa, pTipos, pMes, pAno, pEstado);
                lista1 = lAccPer.ListaAcciones;
                return lista1;
            }
            else
            {
                return null;
            }
        }

        /// <summary>
        /// Selects actions by company, action state, employee state, a DateTime range and an action
        /// type, through ConsultaAccionesPersonal.
        /// </summary>
        public List<TRegAccionPersonal> Consulta_AccionesPersonalPorEstado(string pConexion, int pEmpresa, string pEstadoAP, string pEstadoEmp, DateTime pDesde, DateTime pHasta, string pTipoAccion)
        {
            if (ValidarConexion(pConexion))
            {
                List<TRegAccionPersonal> lista1 = new List<TRegAccionPersonal>();
                TAccionPersonal lAccPer = new TAccionPersonal(_Transaccion.Conexion);
                lAccPer.ConsultaAccionesPersonal(pEmpresa, pEstadoAP, pEstadoEmp, pDesde, pHasta, pTipoAccion);
                lista1 = lAccPer.ListaAcciones;
                return lista1;
            }
            else
            {
                return null;
            }

        }

        /// <summary>
        /// Returns one employee's actions relative to pFecha, using
        /// ConsultaAccionesPersonalPorEmpleado.
        /// </summary>
        public List<TRegAccionPersonal> Consulta_AccionesPersonalPorEmpleado(string pConexion, int pEmpresa, int pEmpleado,DateTime pFecha)
        {
            if (ValidarConexion(pConexion))
            {
                List<TRegAccionPersonal> lista1 = new List<TRegAccionPersonal>();
                TAccionPersonal lAccPer = new TAccionPersonal(_Transaccion.Conexion);
                lAccPer.ConsultaAccionesPersonalPorEmpleado(pEmpresa, pEmpleado, pFecha);
                lista1 = lAccPer.ListaAcciones;
                return lista1;
            }
            else
            {
                return null;
            }
        }

        /// <summary>
        /// Lists an employee's incapacity actions for a given month and year, through
        /// consultarIncapacidad.
        /// </summary>
        public List<TRegAccionPersonal> Consulta_AccionesPersonalIncapacidad(string pConexion, int pEmpresa, int Empleado,int Mes, int Anio)
        {
            if (ValidarConexion(pConexion))
            {
                List<TRegAccionPersonal> lista1 = new List<TRegAccionPersonal>();
                TAccionPersonal lAccPer = new TAccionPersonal(_Transaccion.Conexion);
                lAccPer.consultarIncapacidad(pEmpresa, Empleado, Mes, Anio);
                lista1 = lAccPer.ListaAcciones;
                return lista1;
            }
            else
            {
                return null;
            }
        }

        /// <summary>
        /// Lists an employee's termination actions, through consultarCese.
        /// </summary>
        public List<TRegAccionPersonal> Consulta_AccionesPersonalCese(string pConexion, int pEmpresa, int Empleado)
        {
            if (ValidarConexion(pConexion))
            {
                List<TRegAccionPersonal> lista1 = new List<TRegAccionPersonal>();
                TAccionPersonal lAccPer = new TAccionPersonal(_Transaccion.Conexion);
                lAccPer.consultarCese(pEmpresa, Empleado);
                lista1 = lAccPer.ListaAcciones;
                return lista1;
            }
            else
            {
                return null;
            }
        }

        /// <summary>
        /// Lists every action of one type for a company, through
        /// ConsultaAccionPersonalPorEmpresaYTipo.
        /// </summary>
        public List<TRegAccionPersonal> Consulta_AccionesPersonalPorEmpresaYTipo(string pConexion, int pEmpresa, string Tipo)
        {
            if (ValidarConexion(pConexion))
            {
                List<TRegAccionPersonal> lista1 = new List<TRegAccionPersonal>();
                TAccionPersonal lAccPer = new TAccionPersonal(_Transaccion.Conexion);
                lAccPer.ConsultaAccionPersonalPorEmpresaYTipo(pEmpresa, Tipo);
                lista1 = lAccPer.ListaAcciones;
                return lista1;
            }
            else
            {
                return null;
            }
        }

        /// <summary>
        /// Loads one action by company, employee and action number. The boolean returned by ListKey
        /// is not inspected, so callers get lAccPer.cols in whatever state ListKey left it, or null
        /// when the connection is invalid.
        /// </summary>
        public TRegAccionPersonal Consulta_AccionPersonal(string pConexion, int pEmpresa, int pEmpleado, int pNumero)
        {
            if (ValidarConexion(pConexion))
            {
                TRegAccionPersonal regAccPer = new TRegAccionPersonal();
                TAccionPersonal lAccPer = new TAccionPersonal(_Transaccion.Conexion);
                lAccPer.cols.Empresa = pEmpresa;
                lAccPer.cols.Empleado_id = pEmpleado;
                lAccPer.cols.Numero = pNumero;
                lAccPer.ListKey();
                regAccPer = lAccPer.cols;
                return regAccPer;
            }
            else
            {
                return null;
            }
        }

        /// <summary>
        /// Inserts a personnel action in its own transaction. On success it returns cols.Numero as
        /// text, read after Guardar so it reflects any number Guardar set. Failures return the
        /// error text instead.
        /// </summary>
        public string AccionPersonal_Guardar(string pConexion, TRegAccionPersonal pAccionP)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string vMensaje = "";
                if (ValidarConexion(pConexion))
                {
                    TAccionPersonal lAccPer = new TAccionPersonal(_Transaccion.Conexion);
                    lAccPer.cols = pAccionP;
                    if (!lAccPer.Guardar())
                    {
                        _Transaccion.RollBack();
                        return vMensaje = lAccPer.MsgError;
                    }
                    else
                    {
                        vMensaje = lAccPer.cols.Numero.ToString();
                    }
                    
                }
                else
                {
                    _Transaccion.RollBack();
                    return vMensaje = "Conexión inválida";
                }
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return vMensaje;
            }
            catch(Exception ex)
            {
                _Transaccion.RollBack();
                Metodos.Save_Msg(this, ex.Message, "AccionPersonal_Guardar");
                return ex.Message;
            }
        }

        /// <summary>
        /// Updates a personnel action from the complete record. Returns an empty string on commit,
        /// or the failure or exception text.
        /// </summary>
        public string AccionPersonal_Modificar(string pConexion, TRegAccionPersonal pAccionPersonal)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string vMensaje = "";
                if (ValidarConexion(pConexion))
                {
                    TAccionPersonal lAccPer = new TAccionPersonal(_Transaccion.Conexion);
                    lAccPer.cols = pAccionPersonal;
                    if (!lAccPer.Modificar())
                    {
                        _Transaccion.RollBack();
                        return vMensaje = lAccPer.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return vMensaje = "Conexión inválida";
                }
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return vMensaje;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                Metodos.Save_Msg(this, ex.Message, "AccionPersonal_Modificar");
                return ex.Message;
            }
        }

        /// <summary>
        /// Passes the whole record to ActualizarEstado, which decides which columns change. The
        /// transaction and return rules are the same as for Modificar.
        /// </summary>
        public string AccionPersonal_ActualizarEstado(string pConexion, TRegAccionPersonal pAccionPersonal)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string vMensaje = "";
                if (ValidarConexion(pConexion))
                {
                    TAccionPersonal lAccPer = new TAccionPersonal(_Transaccion.Conexion);
                    lAccPer.cols = pAccionPersonal;
                    if (!lAccPer.ActualizarEstado())
                    {
                        _Transaccion.RollBack();
                        return vMensaje = lAccPer.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return vMensaje = "Conexión inválida";
                }
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return vMensaje;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                Metodos.Save_Msg(this, ex.Message, "AccionPersonal_ActualizarEstado");
                return ex.Message;
            }
        }

        /// <summary>
        /// Deletes one personnel action identified by company, employee and number. Returns an
        /// empty string on commit.
        /// </summary>
        public string AccionPersonal_Eliminar(string pConexion, int Empresa, int Empleado, int Numero)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string vMensaje = "";
                if(ValidarConexion(pConexion))
                {
                    TAccionPersonal lAccPer = new TAccionPersonal(_Transaccion.Conexion);
                    lAccPer.cols.Empresa = Empresa;
                    lAccPer.cols.Empleado_id = Empleado;
                    lAccPer.cols.Numero = Numero;

                    if (!lAccPer.Eliminar())
                    {
                        _Transaccion.RollBack();
                        return vMensaje = lAccPer.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return vMensaje = "Conexión inválida";
                }
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return vMensaje;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                // The label passed here is what appears in the log entry for failures of this
                // method.
                Metodos.Save_Msg(this, ex.Message, "Liquidacion_Eliminar ");
                return ex.Message;
            }
        }    

        /// <summary>
        /// Annuls a personnel action. The helper routine does the work on the shared transaction
        /// without committing, and this method then decides the outcome. If the helper returns any
        /// text that is not blank, every step it took is rolled back together; a blank result
        /// commits them all.
        /// </summary>
        public string AccionPersonal_Anular(string pConexion, TRegAccionPersonal pAccionPersonal)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string vMensaje = "";
                if(ValidarConexion(pConexion))
                {
                    // A record whose Version is exactly "V" goes to AccionPersonal_Anulaciones_V;
                    // any other value, including null, goes to AccionPersonal_Anulaciones.
                    // _Transaccion is passed by ref so both helpers work on the same transaction.
                    if(pAccionPersonal.Version=="V")
                        vMensaje = AccionPersonal_Anulaciones_V(ref _Transaccion,pAccionPersonal);
                    else
                        vMensaje = AccionPersonal_Anulaciones(ref _Transaccion, pAccionPersonal);
                }else
                {
                    _Transaccion.RollBack();
                    return vMensaje = "Conexión inválida";
                }

                // Only non-whitespace text counts as failure. For example, if the header was
                // annulled but the detail step failed, the rollback also undoes the header change.
                if( vMensaje.Trim().Length > 0 )
                {
                    _Transaccion.RollBack();
                    return vMensaje;
                }

                _Transaccion.Commit();
                _Transaccion.Conexion.Close();

                return vMensaje;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                Metodos.Save_Msg(this, ex.Message, "AccionPersonal_Modificar");
                return ex.Message;
            }
        }

        /// <summary>
        /// Runs the annulment steps on pTransaccion.Conexion and leaves commit or rollback to the
        /// caller. First the action header is loaded and marked "N". Next comes type-specific
        /// cleanup for VA, PE, IN and SU. Finally, if no step has reported an error, the general
        /// detail annulment runs. Returns an empty string or the last error recorded.
        /// </summary>
        public string AccionPersonal_Anulaciones(ref TTransaction pTransaccion, TRegAccionPersonal pAccionPersonal)
        {
            string vMensaje = "";

            // The header is keyed by company, employee and action number, taken from the record
            // being annulled.
            _AccionPeriodicoEncabezado = new TAccionPeriodicoEncabezado(pTransaccion.Conexion);
            _AccionPeriodicoEncabezado.Cols.Empresa = pAccionPersonal.Empresa;
            _AccionPeriodicoEncabezado.Cols.Empleado = pAccionPersonal.Empleado_id;
            _AccionPeriodicoEncabezado.Cols.Numero = pAccionPersonal.Numero;
            
            // If ListKey fails, the result is the header's MsgError. If that message is blank, the
            // caller will commit without anything having changed.
            if(_AccionPeriodicoEncabezado.ListKey())
            {
                // Estado is set before Anular, so "N" is the value Anular receives in Cols.
                _AccionPeriodicoEncabezado.Cols.Estado = "N";
                if(_AccionPeriodicoEncabezado.Anular())
                {
                    // vSumaDias accumulates the vacation days to give back to the employee. It
                    // only changes in the VA case.
                    decimal vSumaDias = 0.0m;

                    switch(pAccionPersonal.Tipo)
                    {
                        // For vacations, the DiasAAplicar of details listed with Estado "A" are
                        // summed. For example, two active details of 3 and 2.5 days give 5.5 days,
                        // which is added to the employee's DiasVac below.
                        case "VA":
                            _AccionPeriodicoDetalle = new TAccionPeriodicoDetalle(pTransaccion.Conexion);
                            _AccionPeriodicoDetalle.Cols.Empresa = pAccionPersonal.Empresa;
                            _AccionPeriodicoDetalle.Cols.Empleado = pAccionPersonal.Empleado_id;
                            _AccionPeriodicoDetalle.Cols.Numero = pAccionPersonal.Numero;
                            _AccionPeriodicoDetalle.Cols.Estado = "A";
                            if(_AccionPeriodicoDetalle.ListarDias())
                            {
                                foreach (var Rg in _AccionPeriodicoDetalle.ColsList)
                                {
                                    vSumaDias += Rg.DiasAAplicar;
                                }
                            }
                            else
                            {
                                // When ListarDias returns false with a blank MsgError, this is
                                // treated as having no days to return: the sum stays 0 and no
                                // error is recorded.
                                if(_AccionPeriodicoDetalle.MsgError.Trim().Length>0)
                                {
                                    vMensaje = _AccionPeriodicoDetalle.MsgError;
                                }
                            }
                            _Empleado = new TEmpleado(pTransaccion.Conexion);
                            _Empleado.cols.Empresa = pAccionPersonal.Empresa;
                            _Empleado.cols.Empleado = pAccionPersonal.Empleado_id;
                            // DiasVac on the freshly built employee object is raised by vSumaDias
                            // before ActualizarVacaciones writes it. Usuario_Modifica is copied
                            // from the action so the update records who annulled it.
                            _Empleado.cols.DiasVac = _Empleado.cols.DiasVac + vSumaDias;
                            _Empleado.cols.Usuario_Modifica = pAccionPersonal.Usuario_Modifica;
                            // This and the following steps run even if an earlier step in this
                            // case already failed. A later failure replaces the earlier message,
                            // while a later success leaves it in place.
                            if(!_Empleado.ActualizarVacaciones())
                            {
                                vMensaje = _Empleado.MsgError;
                            }

                            _TRH = new WELVAVEX.RH.TRH(pTransaccion.Conexion);
                            // AnularVacaciones receives the current time for both date arguments
                            // and the state "N", along with the action's key.
                            if (!_TRH.AnularVacaciones(pAccionPersonal.Empresa, pAccionPersonal.Empleado_id, pAccionPersonal.Numero,DateTime.Now,DateTime.Now, "N"))
                            {
                                vMensaje = _TRH.MsgError;
                            }

                            break;
                        // PE, IN and SU take identical paths: detail rows linked to the action in
                        // state "A" are removed by EliminarAccionPDetaLigue, filtered by the
                        // action's own type. Any other type skips straight to the general
                        // annulment.
                        case "PE":
                            _AccionPeriodicoDetalle = new TAccionPeriodicoDetalle(pTransaccion.Conexion);
                            if(!_AccionPeriodicoDetalle.EliminarAccionPDetaLigue(pAccionPersonal.Empresa, pAccionPersonal.Empleado_id, pAccionPersonal.Numero, "A", pAccionPersonal.Tipo))
                            {
                                vMensaje = _AccionPeriodicoDetalle.MsgError;
                            }
                            break;
                        case "IN":
                            _AccionPeriodicoDetalle = new TAccionPeriodicoDetalle(pTransaccion.Conexion);
                            if(!_AccionPeriodicoDetalle.EliminarAccionPDetaLigue(pAccionPersonal.Empresa, pAccionPersonal.Empleado_id, pAccionPersonal.Numero, "A", pAccionPersonal.Tipo))
                            {
                                vMensaje = _AccionPeriodicoDetalle.MsgError;
                            }
                            break;
                        case "SU":
                            _AccionPeriodicoDetalle = new TAccionPeriodicoDetalle(pTransaccion.Conexion);
                            if(!_AccionPeriodicoDetalle.EliminarAccionPDetaLigue(pAccionPersonal.Empresa, pAccionPersonal.Empleado_id, pAccionPersonal.Numero, "A", pAccionPersonal.Tipo))
                            {
                                vMensaje = _AccionPeriodicoDetalle.MsgError;
                            }
                            break;
                        default:
                            break;                            
                    }

                    // The general detail annulment runs only when no earlier step has left a
                    // message, so a failure above stops the remaining detail rows from being
                    // changed.
                    if(vMensaje.Trim().Length==0)
                    {
                        // A new detail object is built so that none of the columns set during the
                        // type-specific step carry over.
                        _AccionPeriodicoDetalle = new TAccionPeriodicoDetalle(pTransaccion.Conexion);
                        _AccionPeriodicoDetalle.Cols.Empresa = pAccionPersonal.Empresa;
                        _AccionPeriodicoDetalle.Cols.Empleado = pAccionPersonal.Empleado_id;
                        _AccionPeriodicoDetalle.Cols.Numero = pAccionPersonal.Numero;
                        _AccionPeriodicoDetalle.Cols.Estado = "N";
                        _AccionPeriodicoDetalle.Cols.EstadoAct = "A"; //Afecta solo Activos
                        if(!_AccionPeriodicoDetalle.AnularGral())
                        {
                            // The message from this step becomes the result, which makes the
                            // caller roll back the header annulment as well.
                            vMensaje = _AccionPeriodicoDetalle.MsgError;
                        }
                    }
                }
                else
                {
                    // Anular failed on the header, so no type-specific or detail step ran.
                    vMensaje = _AccionPeriodicoEncabezado.MsgError;
                }
            }
            else
            {
                vMensaje = _AccionPeriodicoEncabezado.MsgError;
            }

            return vMensaje;
        }

    }
}
