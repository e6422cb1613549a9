/*
 * Business-facade methods of the partial TPlanilla class that sit between callers and the
 * table-access objects for bulk mail with an audit row, entry-control detail records, salary and
 * severance advances, pay-slip (aguinaldo and salary) details, the accounting catalog and cost
 * centers. Most methods first check the caller's connection string with ValidarConexion, build an
 * access object on the shared _Transaccion.Conexion, load key fields into its Cols record and call
 * a lookup, list or write method on it. Failures come back inside the return value: list methods
 * add one record whose MsgError holds the message, single-record methods return a record with
 * MsgError, write methods return the message as a string, and a few advance and aguinaldo lookups
 * return null. The six Guardar, Modificar and Eliminar methods open a transaction first, roll back
 * on every failure path, and commit before closing the connection. Methods with a try block log
 * exceptions through Metodos.Save_Msg under their own name.
 */
using System;
using System.Collections.Generic;
using WELVAVEX.AccesoTablas;

//Libreria de Planillas
using WELVAVEX.Planillas;
using WELVAVEX.Mensajes;

namespace WELVAVEX.ControlBusiness
{
    public partial class TPlanilla : TControlBusiness
    {
        #region EnviarCorreos

        /// <summary>
        /// Hands the whole list to a fresh TEmail's SendLista and returns the list that call
        /// produces, then writes one audit row for the batch. The audit outcome never changes the
        /// returned list. With an invalid connection nothing is sent or audited, and the result is
        /// a one-element list whose only entry carries MsgError, so callers must check MsgError on
        /// the entries rather than rely on the list count.
        /// </summary>
        public List<TEmail> SendLista(string pConexion, int pEmpresa, List<TEmail> pListaEmails, string pTipoEnvio, string pUsuario, string pModulo)
        {
            List<TEmail>                _ListaRespuestas        = new List<TEmail>();
            if (ValidarConexion(pConexion))
            {
                TEmail                  _Email                  = new TEmail();
                // The per-email responses come back from a single call; nothing in this method
                // loops over pListaEmails or inspects the individual results.
                _ListaRespuestas                                = _Email.SendLista(pEmpresa, pListaEmails);

                #region Auditar Envíos Masivos de correos
                // _Audit is a class field, so each call replaces the instance left by the previous
                // one; it is built on _Transaccion.Conexion so the audit write uses the same
                // connection as the rest of this facade.
                _Audit                                          = new WELVAVEX.Planillas.TAudit(_Transaccion.Conexion);
                _Audit.Cols.Type                                = "I";
                _Audit.Cols.TableName                           = "ENVIOCORREO";
                _Audit.Cols.PrimaryKeyField                     = "Empresa|Tipo Envío";
                // Values pair with PrimaryKeyField by position around the "|" separator: for
                // pEmpresa = 3 and pTipoEnvio = "Nomina" this gives "3|Nomina", matching
                // "Empresa|Tipo Envío".
                _Audit.Cols.PrimaryKeyValue                     = pEmpresa.ToString() + "|" + pTipoEnvio;
                // One row describes the whole batch rather than a field change, so field name and
                // old and new values are left empty and EsProceso is set to true.
                _Audit.Cols.FieldName                           = string.Empty;
                _Audit.Cols.OldValue                            = string.Empty;
                _Audit.Cols.NewValue                            = string.Empty;
                _Audit.Cols.Usuario_ID                          = pUsuario;
                _Audit.Cols.Module                              = pModulo;
                _Audit.Cols.EsProceso                           = true;

                // Both branches return the same response list; a failed audit save only calls
                // RollBack on _Transaccion and is not reported to the caller.
                if (!_Audit.Guardar())
                {
                    _Transaccion.RollBack();
                    return _ListaRespuestas;
                }
                else
                {
                    return _ListaRespuestas;
                }

                #endregion Auditar Envíos Masivos de correos
            }
            else
            {
                // The error entry is a blank TEmail with only MsgError set, so it is told apart
                // from real responses by that field alone.
                TEmail                  _EmailErr               = new TEmail();
                _EmailErr.MensajeError                          = "Conexión no valida";
                _ListaRespuestas.Add(_EmailErr);
                return _ListaRespuestas;
            }
        }

        #endregion EnviarCorreos

        #region Control Entrada Marcas
        /// <summary>
        /// Looks up one entry-control detail by its five-part key (ID, Empresa, Sucursal, Empleado,
        /// Fecha) through ListKey. A key with no matching row returns a blank record without
        /// MsgError, while an invalid connection or an exception returns a record whose MsgError
        /// carries the reason, so "not found" and "error" differ only by whether MsgError is
        /// filled.
        /// </summary>
        public TRegControlEntradasDetalle ControlEntradasDetalle_Consulta(string pConexion, Int64 pID, int pEmpresa, int pSucursal, int pEmpleado, DateTime pFecha)
        {
            TRegControlEntradasDetalle _ControlEntradasDetalle = new TRegControlEntradasDetalle();
            try
            {
                // Built before the connection check, so the constructor runs on both paths; on the
                // valid path it is replaced on the next lines before any field is set.
                TControlEntradasDetalle _ControlEntradasDetalle_Local = new TControlEntradasDetalle(_Transaccion.Conexion);

                if (this.ValidarConexion(pConexion))
                {
                    _ControlEntradasDetalle_Local                       = new TControlEntradasDetalle(_Transaccion.Conexion);
                    // All five key parts must be supplied; a mismatch in any one, such as a Fecha
                    // carrying a different time part, is passed to ListKey as given.
                    _ControlEntradasDetalle_Local.Cols.ID               = pID;
                    _ControlEntradasDetalle_Local.Cols.Empresa          = pEmpresa;
                    _ControlEntradasDetalle_Local.Cols.Sucursal         = pSucursal;
                    _ControlEntradasDetalle_Local.Cols.Empleado         = pEmpleado;
                    _ControlEntradasDetalle_Local.Cols.Fecha            = pFecha;

                    if (_ControlEntradasDetalle_Local.ListKey())
                    {
                        // Only a successful ListKey overwrites the blank record created at the
                        // top.
                        _ControlEntradasDetalle                         = _ControlEntradasDetalle_Local.Cols;
                    }
                }
                else
                {
                    TRegControlEntradasDetalle _Err_ControlEntradasDetalle = new TRegControlEntradasDetalle();
                    _Err_ControlEntradasDetalle.MsgError                 = "Conexión inválida";
                    _ControlEntradasDetalle                              = _Err_ControlEntradasDetalle;
                }

                // Reached on both the found and the invalid-connection paths; the catch path below
                // returns without this Close.
                this._Transaccion.Conexion.Close();
                return _ControlEntradasDetalle;
            }
            catch (Exception ex)
            {
                TRegControlEntradasDetalle _Err_ControlEntradasDetalle = new TRegControlEntradasDetalle();
                _Err_ControlEntradasDetalle.MsgError                 = ex.Message;
                _ControlEntradasDetalle = _Err_ControlEntradasDetalle;
                // The exception text is both logged with this method's name as tag and returned to
                // the caller in MsgError.
                Metodos.Save_Msg(this, ex.Message, "ControlEntradasDetalle_Consulta ");
                return _ControlEntradasDetalle;
            }
        }

        /// <summary>
        /// Returns the rows that TControlEntradasDetalle.Listar selects for pParam. On a Listar
        /// failure, an invalid connection or an exception, the list instead holds exactly one
        /// record carrying MsgError, so a one-element list must be checked for MsgError before it
        /// is treated as data.
        /// </summary>
        public List<TRegControlEntradasDetalle> ControlEntradasDetalle_Listar(String pConexion, ParamFilter pParam)
        {
            List<TRegControlEntradasDetalle>    _ListaControlEntradasDetalles           = new List<TRegControlEntradasDetalle>();
            try
            {
                if (ValidarConexion(pConexion))
                {
                    TControlEntradasDetalle     _ControlEntradasDetalle_Local           = new TControlEntradasDetalle(_Transaccion.Conexion);
                    if (_ControlEntradasDetalle_Local.Listar(pParam))
                    {
                        // On success the whole list is replaced by ColsList, so the empty list
                        // created above is dropped.
                        _ListaControlEntradasDetalles                                   = _ControlEntradasDetalle_Local.ColsList;
                    }
                    else
                    {
                        TRegControlEntradasDetalle _Err_ControlEntradasDetalle          = new TRegControlEntradasDetalle();
                        // The access object's own MsgError is forwarded, so the caller sees the
                        // data-layer message rather than a generic one.
                        _Err_ControlEntradasDetalle.MsgError                            = _ControlEntradasDetalle_Local.MsgError;
                        _ListaControlEntradasDetalles.Add(_Err_ControlEntradasDetalle);
                    }
                }
                else
                {
                    TRegControlEntradasDetalle _Err_ControlEntradasDetalle      = new TRegControlEntradasDetalle();
                    _Err_ControlEntradasDetalle.MsgError                        = "Conexión inválida";
                    _ListaControlEntradasDetalles.Add(_Err_ControlEntradasDetalle);
                }


                this._Transaccion.Conexion.Close();
                return _ListaControlEntradasDetalles;
            }
            catch (Exception ex)
            {
                // Unlike the single-record lookup above, this catch path rolls back _Transaccion
                // before building the error record.
                this._Transaccion.RollBack();

                TRegControlEntradasDetalle _Err_ControlEntradasDetalle      = new TRegControlEntradasDetalle();
                _Err_ControlEntradasDetalle.MsgError                        = ex.Message;
                _ListaControlEntradasDetalles.Add(_Err_ControlEntradasDetalle);
                Metodos.Save_Msg(this, ex.Message, "ControlEntradasDetalle_Listar ");
                return _ListaControlEntradasDetalles;
            }
        }

        /// <summary>
        /// Inserts one entry-control detail inside a transaction and returns the resulting Cols.ID
        /// as text, for example "125". Any failure returns a message string instead, so the caller
        /// has to tell an ID from an error message by the content of the string.
        /// </summary>
        public string ControlEntradasDetalle_Guardar(string pConexion, TRegControlEntradasDetalle pControlEntradasDetalle)
        {
            try
            {
                // The transaction is opened before ValidarConexion, which is why the
                // invalid-connection branch also has to roll back before returning.
                _Transaccion.BeginTransaction();

                string                          _Response                       = "";
                if (ValidarConexion(pConexion))
                {
                    TControlEntradasDetalle     _ControlEntradasDetalle_Local   = new TControlEntradasDetalle(_Transaccion.Conexion);
                    // The caller's record becomes Cols as a whole, so Guardar writes the fields
                    // exactly as the caller filled them.
                    _ControlEntradasDetalle_Local.Cols = pControlEntradasDetalle;
                    if (!_ControlEntradasDetalle_Local.Guardar())
                    {
                        _Transaccion.RollBack();
                        // The assignment inside return only hands back the message; RollBack has
                        // already run, so nothing from this call stays in the database.
                        return _Response = _ControlEntradasDetalle_Local.MsgError;
                    }
                    else
                    {
                        // Cols.ID is read after Guardar, so the returned text is whatever ID value
                        // Guardar leaves in the record.
                        _Response                                               = _ControlEntradasDetalle_Local.Cols.ID.ToString();
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return _Response = "Conexión inválida";
                }

                // Commit and Close are reached only after a successful Guardar; every earlier
                // return rolls back first.
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return (_Response);
            }
            catch (Exception ex)
            {
                // RollBack runs before logging so the failed insert is undone whatever Save_Msg
                // does; the raw exception message is returned as the response.
                _Transaccion.RollBack();
                Metodos.Save_Msg(this, ex.Message, "ControlEntradasDetalle_Guardar ");
                return (ex.Message);
            }
        }

        /// <summary>
        /// Updates the record passed in, inside a transaction. Success returns _Response unchanged
        /// as an empty string; failure returns the access object's MsgError, "Conexión inválida" or
        /// the exception message, so any non-empty result means the update was rolled back.
        /// </summary>
        public string ControlEntradasDetalle_Modificar(String pConexion, TRegControlEntradasDetalle pControlEntradasDetalle)
        {
            try
            {
                _Transaccion.BeginTransaction();

                string                      _Response                                   = "";
                if (ValidarConexion(pConexion))
                {
                    TControlEntradasDetalle _ControlEntradasDetalle_Local               = new TControlEntradasDetalle(_Transaccion.Conexion);
                    // The whole caller record is handed to Modificar, so the key fields it carries
                    // decide which row is changed.
                    _ControlEntradasDetalle_Local.Cols                                  = pControlEntradasDetalle;
                    if (!_ControlEntradasDetalle_Local.Modificar())
                    {
                        _Transaccion.RollBack();
                        return _Response = _ControlEntradasDetalle_Local.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return _Response = "Conexión inválida";
                }

                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return (_Response);
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                Metodos.Save_Msg(this, ex.Message, "ControlEntradasDetalle_Modificar ");
                return (ex.Message);
            }
        }

        /// <summary>
        /// Deletes by the same five-part key used in ControlEntradasDetalle_Consulta. Only those
        /// five Cols fields are set; the rest of the record stays as the fresh object created it.
        /// As with Modificar, success returns an empty string and any failure returns a message
        /// after RollBack.
        /// </summary>
        public string ControlEntradasDetalle_Eliminar(string pConexion, Int64 pID, int pEmpresa, int pSucursal, int pEmpleado, DateTime pFecha)
        {
            try
            {
                _Transaccion.BeginTransaction();

                string                      _Response = "";
                if (ValidarConexion(pConexion))
                {
                    TControlEntradasDetalle _ControlEntradasDetalle_Local       = new TControlEntradasDetalle(_Transaccion.Conexion);
                    _ControlEntradasDetalle_Local.Cols.ID                       = pID;
                    _ControlEntradasDetalle_Local.Cols.Empresa                  = pEmpresa;
                    _ControlEntradasDetalle_Local.Cols.Sucursal                 = pSucursal;
                    _ControlEntradasDetalle_Local.Cols.Empleado                 = pEmpleado;
                    _ControlEntradasDetalle_Local.Cols.Fecha                    = pFecha;
                    if (!_ControlEntradasDetalle_Local.Eliminar())
                    {
                        _Transaccion.RollBack();
                        return _Response                                        = _ControlEntradasDetalle_Local.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return _Response                                            = "Conexión inválida";
                }

                // Commit follows a successful Eliminar only; both failure branches above have
                // already rolled back and returned.
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return (_Response);
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                Metodos.Save_Msg(this, ex.Message, "ControlEntradasDetalle_Eliminar ");
                return (ex.Message);
            }
        }
        #endregion Control Entrada Marcas

        #region Adelanto de Planillas
        /// <summary>
        /// Fetches a salary advance for company, employee, payroll type and pNomina. An invalid
        /// connection returns null; otherwise the result is always _AdelantoPlanilla.cols, on
        /// success and on a failed lookup alike, so a failed lookup gives back whatever that cols
        /// holds rather than null or an error record. There is no try block, so exceptions reach
        /// the caller.
        /// </summary>
        public AccesoTablas.TRegDetalleAdelanto Consulta_AdelantoSalario(string pConexion, int pEmpresa, int pTipoPlanilla, int pEmpleado, string pNomina)
        {
            if (ValidarConexion(pConexion))
            {
                // This record is overwritten or bypassed on both branches below; it never reaches
                // the caller unchanged.
                TRegDetalleAdelanto             _Adelantos                      = new TRegDetalleAdelanto();
                TAdelantoPlanilla               _AdelantoPlanilla               = new TAdelantoPlanilla(_Transaccion.Conexion);

                // getAdelantoSalario receives empleado before tipo planilla, an order that differs
                // from this method's own parameter list, so the arguments must not be passed
                // positionally in signature order.
                if (_AdelantoPlanilla.getAdelantoSalario(pEmpresa, pEmpleado, pTipoPlanilla, pNomina))
                {
                    _Adelantos                                                  = _AdelantoPlanilla.cols;
                    return _Adelantos;
                }
                else
                {
                    return _AdelantoPlanilla.cols;
                }
            }
            else
            {
                return null;
            }
        }

        /// <summary>
        /// Fetches one severance advance identified by pID for the given company, employee and
        /// payroll type. Null on an invalid connection; otherwise _AdelantoCes.cols on success and
        /// failure alike, with no try block.
        /// </summary>
        public AccesoTablas.TRegDetalleAdelantoCesantia Consulta_AdelantoCesantia(string pConexion, int pEmpresa, int pTipoPlanilla, int pEmpleado, int pID)
        {
            if (ValidarConexion(pConexion))
            {
                TRegDetalleAdelantoCesantia         _AdelantoCesantia           = new TRegDetalleAdelantoCesantia();
                TAdelantoCesantia                   _AdelantoCes                = new TAdelantoCesantia(_Transaccion.Conexion);

                // Same empleado-before-tipo-planilla argument order as the salary advance lookup.
                if (_AdelantoCes.getAdelantoCesantia(pEmpresa, pEmpleado, pTipoPlanilla, pID))
                {
                    _AdelantoCesantia                                           = _AdelantoCes.cols;
                    return _AdelantoCesantia;
                }
                else
                {
                    return _AdelantoCes.cols;
                }
            }
            else
            {
                return null;
            }
        }

        /// <summary>
        /// Takes no employee, only company, payroll type and pFecha, and returns a list. Null on an
        /// invalid connection; otherwise _AdelantoCes.ColsList whether or not
        /// getAdelantoCesantiaSalario succeeds, so a failed query is reported only through whatever
        /// that list holds.
        /// </summary>
        public List<AccesoTablas.TRegDetalleAdelantoCesantia> Consulta_AdelantoCesantiaSal(string pConexion,int pEmpresa, int pTipoPlanilla, DateTime pFecha)
        {
            if (ValidarConexion(pConexion))
            {
                List<TRegDetalleAdelantoCesantia>       _AdelantoCesantia               = new List<TRegDetalleAdelantoCesantia>();
                TAdelantoCesantia                       _AdelantoCes                    = new TAdelantoCesantia(_Transaccion.Conexion);

                if (_AdelantoCes.getAdelantoCesantiaSalario(pEmpresa, pTipoPlanilla, pFecha))
                {
                    _AdelantoCesantia                                               = _AdelantoCes.ColsList;
                    return _AdelantoCesantia;
                }
                else
                {
                    return _AdelantoCes.ColsList;
                }
            }
            else
            {
                return null;
            }
        }

        /// <summary>
        /// Unlike the other advance lookups, this one never returns null: an invalid connection and
        /// a failed ConsultarDiasAdelantoCesantia both return a new empty record, so a caller
        /// cannot tell these two cases apart from the result.
        /// </summary>
        public AccesoTablas.TRegDetalleAdelantoCesantia Consulta_DiasAdelantoCesantia(string pConexion,int pEmpresa, int pTipoPlanilla, int pEmpleado)
        {
            if (ValidarConexion(pConexion))
            {
                TRegDetalleAdelantoCesantia             _Dias                           = new TRegDetalleAdelantoCesantia();
                TAdelantoCesantia                       _Cesantia                       = new TAdelantoCesantia(_Transaccion.Conexion);
                // Again empleado is passed before tipo planilla.
                if (_Cesantia.ConsultarDiasAdelantoCesantia(pEmpresa, pEmpleado, pTipoPlanilla))
                {
                    _Dias                                                               = _Cesantia.cols;
                    return _Dias;
                }
                else
                {
                    return new TRegDetalleAdelantoCesantia();
                }
            }
            else
            {
                return new TRegDetalleAdelantoCesantia();
            }
        }

        #endregion Adelanto de Planillas

        #region Colilla de Pago
        /// <summary>
        /// Queries straight on _Transaccion.Conexion and has no try block, so exceptions from
        /// getColillaAguinaldo reach the caller. pDesde and pHasta go through as strings unchanged.
        /// A failed lookup returns null rather than an error record, while success returns the
        /// object's ListaAguinaldo.
        /// </summary>
        public List<TRegDetalleAguinaldo> Consulta_DetalleAguinaldo(string pConexion, int pEmpresa, int pEmpleado, string pDesde, string pHasta)
        {
            List<TRegDetalleAguinaldo>                      _ListaAguinaldo     = new List<TRegDetalleAguinaldo>();
            TDetalleAguinaldo                               _Aguinaldo          = new Planillas.TDetalleAguinaldo(_Transaccion.Conexion);
            if (_Aguinaldo.getColillaAguinaldo(pEmpresa, pEmpleado, pDesde, pHasta))
            {
                _ListaAguinaldo = _Aguinaldo.ListaAguinaldo;             
            }
            else
                _ListaAguinaldo = null;

            return _ListaAguinaldo;
        }

        /// <summary>
        /// Same aguinaldo pay-slip data selected by a ParamFilter instead of fixed arguments, with
        /// the list error convention: a failure yields one record carrying MsgError instead of
        /// null.
        /// </summary>
        public List<TRegDetalleAguinaldo> Consulta_DetalleAguinaldoCorreo(string pConexion, ParamFilter pParam)
        {
            List<TRegDetalleAguinaldo>                       _ListaAguinaldo    = new List<TRegDetalleAguinaldo>();
            
            try
            {
                if (ValidarConexion(pConexion))
                {
                    TDetalleAguinaldo                        _Aguinaldo          = new Planillas.TDetalleAguinaldo(_Transaccion.Conexion);
                    // getColillaAguinaldoCorreo decides from pParam which rows go into
                    // ListaAguinaldo; this method only forwards the filter.
                    if (_Aguinaldo.getColillaAguinaldoCorreo(pParam))
                    {
                        _ListaAguinaldo                                          = _Aguinaldo.ListaAguinaldo;
                    }
                    else
                    {
                        TRegDetalleAguinaldo                 _Err_Aguinaldo      = new TRegDetalleAguinaldo();
                        _Err_Aguinaldo.MsgError                                  = _Aguinaldo.MsgError;

                        _ListaAguinaldo.Add(_Err_Aguinaldo);
                    }
                }
                else
                {
                    TRegDetalleAguinaldo                    _Err_Aguinaldo       = new TRegDetalleAguinaldo();
                    _Err_Aguinaldo.MsgError                                      = "Conexión inválida";


                    _ListaAguinaldo.Add(_Err_Aguinaldo);
                }

                // Closed on both the data and the invalid-connection paths; the catch path returns
                // without Close or RollBack.
                this._Transaccion.Conexion.Close();
                return _ListaAguinaldo;
            }
            catch (Exception ex)
            {
                TRegDetalleAguinaldo                        _Err_Aguinaldo      = new TRegDetalleAguinaldo();
                _Err_Aguinaldo.MsgError                                         = ex.Message;

                _ListaAguinaldo.Add(_Err_Aguinaldo);
                Metodos.Save_Msg(this, ex.Message, "Consulta_DetalleAguinaldoCorreo");
                return _ListaAguinaldo;
            }
        }
        
        /// <summary>
        /// Returns the accumulated aguinaldo for one employee between pAnoIni and pAnoFin, both
        /// passed as integers to getTotalAguinaldo. A failed lookup returns null; there is no
        /// connection check and no try block.
        /// </summary>
        public TRegDetalleAguinaldo Consulta_AcumuladoAguinaldo(string pConexion, int pEmpresa, int pEmpleado, int pAnoIni, int pAnoFin)
        {
            TRegDetalleAguinaldo    _Aguinaldo              = new TRegDetalleAguinaldo();
            TDetalleAguinaldo       _Acumulado              = new Planillas.TDetalleAguinaldo(_Transaccion.Conexion);
            if (_Acumulado.getTotalAguinaldo(pEmpresa, pEmpleado, pAnoIni, pAnoFin))
            {
                _Aguinaldo = _Acumulado.cols;
            }
            else
                _Aguinaldo = null;

            return _Aguinaldo;
        }

        /// <summary>
        /// Takes no connection string and runs directly on _Transaccion.Conexion without a try
        /// block. A failed getDetalleColillaSalario returns the empty list created here, not null,
        /// unlike Consulta_DetalleAguinaldo.
        /// </summary>
        public List<TRegDetalleSalario> Consulta_DetalleSalario(int pEmpresa, int pEmpleado, int pTipoPlanilla, string pNomina)
        {
            List<TRegDetalleSalario>    _ListaSalario   = new List<TRegDetalleSalario>();
            TDetalleSalario             _Salario        = new Planillas.TDetalleSalario(_Transaccion.Conexion);
            if (_Salario.getDetalleColillaSalario(pEmpresa, pEmpleado, pTipoPlanilla, pNomina))
            {
                _ListaSalario = _Salario.ListaSalario;
            }
            return _ListaSalario;
        }

        /// <summary>
        /// ParamFilter-driven salary pay-slip detail with the list error convention: a failed
        /// query, an invalid connection or an exception each give one record with MsgError. The
        /// catch path logs but, unlike the entry, catalog and cost-center list methods, does not
        /// roll back.
        /// </summary>
        public List<TRegDetalleSalario> Consulta_DetalleSalarioCorreo(string pConexion, ParamFilter pParam)
        {
            List<TRegDetalleSalario>                    _ListaSalario       = new List<TRegDetalleSalario>();

            try
            {
                if(ValidarConexion(pConexion))
                {
                    TDetalleSalario                         _Salario        = new Planillas.TDetalleSalario(_Transaccion.Conexion);
                    if (_Salario.getDetalleColillaSalarioCorreo(pParam))
                    {
                        _ListaSalario                                       = _Salario.ListaSalario;
                    }
                    else
                    {
                        TRegDetalleSalario                  _Err_Salario    = new TRegDetalleSalario();
                        _Err_Salario.MsgError                               = _Salario.MsgError;

                        _ListaSalario.Add(_Err_Salario);
                    }
                }
                else
                {
                    TRegDetalleSalario                  _Err_Salario        = new TRegDetalleSalario();
                    _Err_Salario.MsgError                                   = "Conexión inválida";


                    _ListaSalario.Add(_Err_Salario);
                }

                this._Transaccion.Conexion.Close();
                return _ListaSalario;
            }
            catch (Exception ex)
            {
                TRegDetalleSalario                  _Err_Salario            = new TRegDetalleSalario();
                _Err_Salario.MsgError                                       = ex.Message;

                _ListaSalario.Add(_Err_Salario);
                Metodos.Save_Msg(this, ex.Message, "Consulta_DetalleSalarioCorreo");
                return _ListaSalario;
            }
        }

        #endregion Colilla de Pago

        #region Catalogo
        /// <summary>
        /// Looks up one catalog account by Empresa and numeric ID via ListKey. A missing or failing
        /// lookup returns a blank record carrying _Catalogo's MsgError; an invalid connection or
        /// exception returns a record with that message instead.
        /// </summary>
        public TRegCatalogo Catalogo_Consulta(string pConexion, Int32 pEmpresa, Int32 pCuenta)
        {
            TRegCatalogo _RegCatalogo = new TRegCatalogo();
            try
            {
                // _Catalogo is a class field shared by every catalog method, so each call replaces
                // the instance; this first one is built even when the connection later fails
                // validation.
                _Catalogo = new WELVAVEX.Contabilidad.TCatalogo(_Transaccion.Conexion);

                if (this.ValidarConexion(pConexion))
                {
                    _Catalogo = new WELVAVEX.Contabilidad.TCatalogo(_Transaccion.Conexion);
                    _Catalogo.Cols.Empresa = pEmpresa;
                    _Catalogo.Cols.ID = pCuenta;
                    if (_Catalogo.ListKey())
                    {
                        _RegCatalogo = _Catalogo.Cols;
                    }
                    else
                    {
                        // Here the blank record created at the top gets the data-layer message, so
                        // "not found" is reported, unlike the ID-only overload further down.
                        _RegCatalogo.MsgError = _Catalogo.MsgError;
                    }
                }
                else
                {
                    TRegCatalogo _Err_Catalogo = new TRegCatalogo();
                    _Err_Catalogo.MsgError = "Conexión inválida";
                    _RegCatalogo = _Err_Catalogo;
                }

                this._Transaccion.Conexion.Close();
                return _RegCatalogo;
            }
            catch (Exception ex)
            {
                TRegCatalogo _Err_Catalogo = new TRegCatalogo();
                _Err_Catalogo.MsgError = ex.Message;
                _RegCatalogo = _Err_Catalogo;
                Metodos.Save_Msg(this, ex.Message, "Catalogo_Consulta");
                return _RegCatalogo;
            }
        }

        /// <summary>
        /// Same contract as the numeric lookup, but keyed by the account code string in Cols.Cuenta
        /// and resolved through ListKeyCuenta.
        /// </summary>
        public TRegCatalogo Catalogo_ConsultaCuenta(string pConexion, Int32 pEmpresa, String pCuenta)
        {
            TRegCatalogo _RegCatalogo = new TRegCatalogo();
            try
            {
                _Catalogo = new WELVAVEX.Contabilidad.TCatalogo(_Transaccion.Conexion);

                if (this.ValidarConexion(pConexion))
                {
                    _Catalogo = new WELVAVEX.Contabilidad.TCatalogo(_Transaccion.Conexion);
                    _Catalogo.Cols.Empresa = pEmpresa;
                    _Catalogo.Cols.Cuenta = pCuenta;
                    if (_Catalogo.ListKeyCuenta())
                    {
                        _RegCatalogo = _Catalogo.Cols;
                    }
                    else
                    {
                        _RegCatalogo.MsgError = _Catalogo.MsgError;
                    }
                }
                else
                {
                    TRegCatalogo _Err_Catalogo = new TRegCatalogo();
                    _Err_Catalogo.MsgError = "Conexión inválida";
                    _RegCatalogo = _Err_Catalogo;
                }

                this._Transaccion.Conexion.Close();
                return _RegCatalogo;
            }
            catch (Exception ex)
            {
                TRegCatalogo _Err_Catalogo = new TRegCatalogo();
                _Err_Catalogo.MsgError = ex.Message;
                _RegCatalogo = _Err_Catalogo;
                Metodos.Save_Msg(this, ex.Message, "Catalogo_ConsultaCuenta");
                return _RegCatalogo;
            }
        }

        /// <summary>
        /// Lists catalog rows chosen by pParam through _Catalogo.Listar. Failure of any kind
        /// returns one record with MsgError; the catch path rolls back _Transaccion before logging.
        /// </summary>
        public List<TRegCatalogo> Catalogo_Listar(String pConexion, ParamFilter pParam)
        {
            List<TRegCatalogo> _ListaCatalogos = new List<TRegCatalogo>();
            try
            {
                if (ValidarConexion(pConexion))
                {
                    _Catalogo = new WELVAVEX.Contabilidad.TCatalogo(_Transaccion.Conexion);
                    if (_Catalogo.Listar(pParam))
                    {
                        _ListaCatalogos = _Catalogo.ColsList;
                    }
                    else
                    {
                        TRegCatalogo _Err_Catalogo = new TRegCatalogo();
                        _Err_Catalogo.MsgError = _Catalogo.MsgError;
                        _ListaCatalogos.Add(_Err_Catalogo);
                    }
                }
                else
                {
                    TRegCatalogo _Err_Catalogo = new TRegCatalogo();
                    _Err_Catalogo.MsgError = "Conexión inválida";
                    _ListaCatalogos.Add(_Err_Catalogo);
                }


                this._Transaccion.Conexion.Close();
                return _ListaCatalogos;
            }
            catch (Exception ex)
            {
                this._Transaccion.RollBack();

                TRegCatalogo _Err_Catalogo = new TRegCatalogo();
                _Err_Catalogo.MsgError = ex.Message;
                _ListaCatalogos.Add(_Err_Catalogo);
                Metodos.Save_Msg(this, ex.Message, "Catalogo_Listar");
                return _ListaCatalogos;
            }
        }

        /// <summary>
        /// Overload keyed by ID alone: Empresa is left as the fresh TCatalogo sets it. When ListKey
        /// finds nothing the blank record comes back without MsgError, so callers cannot tell "not
        /// found" from an empty account here.
        /// </summary>
        public TRegCatalogo Catalogo_Consulta(string pConexion, Int32 pID)
        {
            TRegCatalogo _RegCatalogo = new TRegCatalogo();
            try
            {
                _Catalogo = new WELVAVEX.Contabilidad.TCatalogo(_Transaccion.Conexion);

                if (this.ValidarConexion(pConexion))
                {
                    _Catalogo = new WELVAVEX.Contabilidad.TCatalogo(_Transaccion.Conexion);
                    _Catalogo.Cols.ID = pID;
                    if (_Catalogo.ListKey())
                    {
                        _RegCatalogo = _Catalogo.Cols;
                    }
                }
                else
                {
                    TRegCatalogo _Err_Catalogo = new TRegCatalogo();
                    _Err_Catalogo.MsgError = "Conexión inválida";
                    _RegCatalogo = _Err_Catalogo;
                }

                this._Transaccion.Conexion.Close();
                return _RegCatalogo;
            }
            catch (Exception ex)
            {
                TRegCatalogo _Err_Catalogo = new TRegCatalogo();
                _Err_Catalogo.MsgError = ex.Message;
                _RegCatalogo = _Err_Catalogo;
                Metodos.Save_Msg(this, ex.Message, "Catalogo_Consulta ");
                return _RegCatalogo;
            }
        }

        /// <summary>
        /// Inserts a catalog account inside a transaction and returns Cols.ID as text after
        /// Guardar, for example "1040"; any failure rolls back and returns the message instead.
        /// </summary>
        public string Catalogo_Guardar(string pConexion, TRegCatalogo pCatalogo)
        {
            try
            {
                _Transaccion.BeginTransaction();

                string _Response = "";
                if (ValidarConexion(pConexion))
                {
                    _Catalogo = new WELVAVEX.Contabilidad.TCatalogo(_Transaccion.Conexion);
                    // The caller's record is used as Cols, so all fields, including Empresa and
                    // any ID, come from the caller.
                    _Catalogo.Cols = pCatalogo;
                    if (!_Catalogo.Guardar())
                    {
                        _Transaccion.RollBack();
                        return _Response = _Catalogo.MsgError;
                    }
                    else
                    {
                        _Response = _Catalogo.Cols.ID.ToString();
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return _Response = "Conexión inválida";
                }

                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return (_Response);
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                Metodos.Save_Msg(this, ex.Message, "Catalogo_Guardar ");
                return (ex.Message);
            }
        }

        /// <summary>
        /// Updates a catalog account from the caller's record. An empty string means the update was
        /// committed; any other string is the message of a rolled-back attempt.
        /// </summary>
        public string Catalogo_Modificar(string pConexion, TRegCatalogo pCatalogo)
        {
            try
            {
                _Transaccion.BeginTransaction();

                string _Response = "";
                if (ValidarConexion(pConexion))
                {
                    _Catalogo = new WELVAVEX.Contabilidad.TCatalogo(_Transaccion.Conexion);
                    _Catalogo.Cols = pCatalogo;
                    if (!_Catalogo.Modificar())
                    {
                        _Transaccion.RollBack();
                        return _Response = _Catalogo.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return _Response = "Conexión inválida";
                }

                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return (_Response);
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                Metodos.Save_Msg(this, ex.Message, "Catalogo_Modificar ");
                return (ex.Message);
            }
        }

        /// <summary>
        /// Deletes by ID alone; Empresa is not set on Cols, so only the ID is filled in for
        /// Eliminar. Returns an empty string on commit, otherwise the rollback message.
        /// </summary>
        public string Catalogo_Eliminar(string pConexion, Int32 pID)
        {
            try
            {
                _Transaccion.BeginTransaction();

                string _Response = "";
                if (ValidarConexion(pConexion))
                {
                    _Catalogo = new WELVAVEX.Contabilidad.TCatalogo(_Transaccion.Conexion);
                    _Catalogo.Cols.ID = pID;
                    if (!_Catalogo.Eliminar())
                    {
                        _Transaccion.RollBack();
                        return _Response = _Catalogo.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return _Response = "Conexión inválida";
                }

                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return (_Response);
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                Metodos.Save_Msg(this, ex.Message, "Catalogo_Eliminar ");
                return (ex.Message);
            }
        }
        #endregion

        #region CentroCostos
        /// <summary>
        /// Looks up a cost center by Empresa and ID. Cols.ID takes text, so the numeric pId is
        /// converted, e.g. 15 becomes "15". A failed ListKey returns a blank record carrying
        /// _CentroCosto's MsgError.
        /// </summary>
        public TRegCentroCosto CentroCostos_Consulta(string pConexion, Int32 pEmpresa, Int32 pId)
        {
            TRegCentroCosto _RegCentroCosto = new TRegCentroCosto();
            try
            {
                // _CentroCosto is a class field used by all the cost-center methods, so each call
                // replaces the instance left by the previous one.
                _CentroCosto = new WELVAVEX.Contabilidad.TCentroCosto(_Transaccion.Conexion);

                if (this.ValidarConexion(pConexion))
                {
                    _CentroCosto = new WELVAVEX.Contabilidad.TCentroCosto(_Transaccion.Conexion);
                    _CentroCosto.Cols.Empresa = pEmpresa;
                    _CentroCosto.Cols.ID = pId.ToString();
                    if (_CentroCosto.ListKey())
                    {
                        _RegCentroCosto = _CentroCosto.Cols;
                    }
                    else
                    {
                        _RegCentroCosto.MsgError = _CentroCosto.MsgError;
                    }
                }
                else
                {
                    TRegCentroCosto _Err_CentroCosto = new TRegCentroCosto();
                    _Err_CentroCosto.MsgError = "Conexión inválida";
                    _RegCentroCosto = _Err_CentroCosto;
                }

                this._Transaccion.Conexion.Close();
                return _RegCentroCosto;
            }
            catch (Exception ex)
            {
                TRegCentroCosto _Err_CentroCosto = new TRegCentroCosto();
                _Err_CentroCosto.MsgError = ex.Message;
                _RegCentroCosto = _Err_CentroCosto;
                Metodos.Save_Msg(this, ex.Message, "CentroCostos_Consulta ");
                return _RegCentroCosto;
            }
        }
        /// <summary>
        /// Same contract as CentroCostos_Consulta, but keyed by the cost-center code in
        /// Centro_Costo and resolved through ListKeyCentroCosto.
        /// </summary>
        public TRegCentroCosto CentroCostos_ConsultaCentroCosto(string pConexion, Int32 pEmpresa, string pCCosto)
        {
            TRegCentroCosto _RegCentroCosto = new TRegCentroCosto();
            try
            {
                _CentroCosto = new WELVAVEX.Contabilidad.TCentroCosto(_Transaccion.Conexion);

                if (this.ValidarConexion(pConexion))
                {
                    _CentroCosto = new WELVAVEX.Contabilidad.TCentroCosto(_Transaccion.Conexion);
                    _CentroCosto.Cols.Empresa = pEmpresa;
                    _CentroCosto.Cols.Centro_Costo = pCCosto;
                    if (_CentroCosto.ListKeyCentroCosto())
                    {
                        _RegCentroCosto = _CentroCosto.Cols;
                    }
                    else
                    {
                        _RegCentroCosto.MsgError = _CentroCosto.MsgError;
                    }
                }
                else
                {
                    TRegCentroCosto _Err_CentroCosto = new TRegCentroCosto();
                    _Err_CentroCosto.MsgError = "Conexión inválida";
                    _RegCentroCosto = _Err_CentroCosto;
                }

                this._Transaccion.Conexion.Close();
                return _RegCentroCosto;
            }
            catch (Exception ex)
            {
                TRegCentroCosto _Err_CentroCosto = new TRegCentroCosto();
                _Err_CentroCosto.MsgError = ex.Message;
                _RegCentroCosto = _Err_CentroCosto;
                Metodos.Save_Msg(this, ex.Message, "CentroCostos_ConsultaCentroCosto ");
                return _RegCentroCosto;
            }
        }

        /// <summary>
        /// Lists cost centers for pParam through Listar_CXCC; failure of any kind gives a single
        /// record with MsgError, and the catch path rolls back before logging.
        /// </summary>
        public List<TRegCentroCosto> CentroCostos_Listar(String pConexion, ParamFilter pParam)
        {
            List<TRegCentroCosto> _ListaCentroCostos = new List<TRegCentroCosto>();
            try
            {
                if (ValidarConexion(pConexion))
                {
                    _CentroCosto = new WELVAVEX.Contabilidad.TCentroCosto(_Transaccion.Conexion);
                    if (_CentroCosto.Listar_CXCC(pParam))
                    {
                        _ListaCentroCostos = _CentroCosto.ColsList;
                    }
                    else
                    {
                        TRegCentroCosto _Err_CentroCosto = new TRegCentroCosto();
                        _Err_CentroCosto.MsgError = _CentroCosto.MsgError;
                        _ListaCentroCostos.Add(_Err_CentroCosto);
                    }
                }
                else
                {
                    TRegCentroCosto _Err_CentroCosto = new TRegCentroCosto();
                    _Err_CentroCosto.MsgError = "Conexión inválida";
                    _ListaCentroCostos.Add(_Err_CentroCosto);
                }


                this._Transaccion.Conexion.Close();
                return _ListaCentroCostos;
            }
            catch (Exception ex)
            {
                this._Transaccion.RollBack();

                TRegCentroCosto _Err_CentroCosto = new TRegCentroCosto();
                _Err_CentroCosto.MsgError = ex.Message;
                _ListaCentroCostos.Add(_Err_CentroCosto);
                Metodos.Save_Msg(this, ex.Message, "CentroCostos_Listar");
                return _ListaCentroCostos;
            }
        }

        //Centros de costos por cuenta
        public List<TRegCentroCosto> CentroCostos_ListarCCC(String pConexion, ParamFilter pParam)
        {
            // Same shape as CentroCostos_Listar but calls the plain Listar on TCentroCosto, so
            // pParam is applied by that method; its catch block logs under the tag
            // "CentroCostos_Listar", the same tag the other list method uses.
            List<TRegCentroCosto> _ListaCentroCostos = new List<TRegCentroCosto>();
            try
            {
                if (ValidarConexion(pConexion))
                {
                    _CentroCosto = new WELVAVEX.Contabilidad.TCentroCosto(_Transaccion.Conexion);
                    if (_CentroCosto.Listar(pParam))
                    {
                        _ListaCentroCostos = _CentroCosto.ColsList;
                    }
                    else
                    {
                        TRegCentroCosto _Err_ColCentroCostos = new TRegCentroCosto();
                        _Err_ColCentroCostos.MsgError = _CentroCosto.MsgError;
                        _ListaCentroCostos.Add(_Err_ColCentroCostos);
                    }
                }
                else
                {
                    TRegCentroCosto _Err_ColCentroCostos = new TRegCentroCosto();
                    _Err_ColCentroCostos.MsgError = "Conexión inválida";
                    _ListaCentroCostos.Add(_Err_ColCentroCostos);
                }
                // Closed after both the data and the invalid-connection paths; the catch path
                // rolls back instead.
                this._Transaccion.Conexion.Close();
                return _ListaCentroCostos;
            }
            catch (Exception ex)
            {
                this._Transaccion.RollBack();

                TRegCentroCosto _Err_ColCentroCostos = new TRegCentroCosto();
                _Err_ColCentroCostos.MsgError = ex.Message;
                _ListaCentroCostos.Add(_Err_ColCentroCostos);
                Metodos.Save_Msg(this, ex.Message, "CentroCostos_Listar");
                return _ListaCentroCostos;
            }
        }

        /// <summary>
        /// Lists cost centers through Listar_CXCCXE with the same single-error-record convention.
        /// Exceptions are logged under the tag "CentroCostos_ListarEmpresa" rather than this
        /// method's exact name, so log searches must use that tag.
        /// </summary>
        public List<TRegCentroCosto> CentroCostos_ListarCXCCEmpresa(string pConexion, ParamFilter pParam)
        {
            List<TRegCentroCosto> _ListaCentroCostos = new List<TRegCentroCosto>();
            try
            {
                if (ValidarConexion(pConexion))
                {
                    _CentroCosto = new WELVAVEX.Contabilidad.TCentroCosto(_Transaccion.Conexion);
                    if (_CentroCosto.Listar_CXCCXE(pParam))
                    {
                        _ListaCentroCostos = _CentroCosto.ColsList;
                    }
                    else
                    {
                        TRegCentroCosto _Err_ColCentroCostos = new TRegCentroCosto();
                        _Err_ColCentroCostos.MsgError = _CentroCosto.MsgError;
                        _ListaCentroCostos.Add(_Err_ColCentroCostos);
                    }
                }
                else
                {
                    TRegCentroCosto _Err_ColCentroCostos = new TRegCentroCosto();
                    _Err_ColCentroCostos.MsgError = "Conexión inválida";
                    _ListaCentroCostos.Add(_Err_ColCentroCostos);
                }
                this._Transaccion.Conexion.Close();
                return _ListaCentroCostos;
            }
            catch (Exception ex)
            {
                this._Transaccion.RollBack();

                TRegCentroCosto _Err_ColCentroCostos = new TRegCentroCosto();
                _Err_ColCentroCostos.MsgError = ex.Message;
                _ListaCentroCostos.Add(_Err_ColCentroCostos);
                Metodos.Save_Msg(this, ex.Message, "CentroCostos_ListarEmpresa");
                return _ListaCentroCostos;
            }
        }
        #endregion CentroCostos
    }
}
