/*
 * Exposes payroll-type and insurance-type maintenance, plus payroll batch processes, as methods
 * that report their outcome as a string or record instead of throwing. Each method checks the
 * caller's connection key with ValidarConexion. It then builds a data-access object from the
 * Planillas namespace on the shared _Transaccion.Conexion, copies request values into its Cols,
 * and calls one operation whose false result is read back through MsgError. Writing methods wrap
 * this in BeginTransaction and Commit. The Generar methods add a TAudit entry and a TAuditoria
 * movement in the same transaction after the process succeeds. The data-access objects live in
 * instance fields that every call overwrites, so one TPlanilla instance carries only the state of
 * its latest call.
 */
using System;
using System.Collections.Generic;
using System.Reflection;
using WELVAVEX.ActivosFijos;
using WELVAVEX.AccesoTablas;
using WELVAVEX.Planillas;
using System.Data.SqlClient;
using WELVAVEX.Mensajes;
using WELVAVEX.Contabilidad;

namespace WELVAVEX.ControlBusiness
{
    public partial class TPlanilla : TControlBusiness
    {
        #region Planillas
        /// <summary>
        /// Saves a payroll type by passing the whole record to TTipoPlanilla.Guardar. An empty
        /// string means success; otherwise the text is the data layer's MsgError, the
        /// invalid-connection notice or an exception message. Unlike the TipoSeguro and Generar
        /// methods, exceptions here are returned without being logged through Metodos.Save_Msg.
        /// </summary>
        public String TipoPlanilla_Guardar(string pConexion, TRegTipoPlanilla pTipoPlanilla)
        {
            try
            {
                // The transaction is opened before the connection key is checked, so even a
                // rejected call begins a transaction and then rolls it back.
                _Transaccion.BeginTransaction();
                string pMensaje = "";
                if (ValidarConexion(pConexion))
                {
                    // The data object is built on _Transaccion.Conexion so its statements run
                    // inside the transaction just opened, and a fresh instance per call starts
                    // with its own Cols and MsgError.
                    _TipoPlanilla = new WELVAVEX.Planillas.TTipoPlanilla(_Transaccion.Conexion);
                    if (!_TipoPlanilla.Guardar(pTipoPlanilla))
                    {
                        _Transaccion.RollBack();
                        // MsgError is read so the caller receives the data layer's explanation
                        // instead of the empty success string.
                        pMensaje = _TipoPlanilla.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    pMensaje = "Conexión inválida";
                }
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return pMensaje;
            }
            catch (Exception ex)
            {
                // Any exception from the transaction, the validation or the data layer ends here,
                // and its message text becomes the return value, so any non-empty string signals
                // failure.
                _Transaccion.RollBack();
                return ex.Message;
            }
        }
        /// <summary>
        /// Same flow as TipoPlanilla_Guardar, but the full record goes to TTipoPlanilla.Modificar;
        /// success is again an empty string.
        /// </summary>
        public String TipoPlanilla_Modificar(string pConexion, TRegTipoPlanilla pTipoPlanilla)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string pMensaje = "";
                if (ValidarConexion(pConexion))
                {
                    _TipoPlanilla = new WELVAVEX.Planillas.TTipoPlanilla(_Transaccion.Conexion);
                    if (!_TipoPlanilla.Modificar(pTipoPlanilla))
                    {
                        _Transaccion.RollBack();
                        pMensaje = _TipoPlanilla.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    pMensaje = "Conexión inválida";
                }
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return pMensaje;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                return ex.Message;
            }
        }
        /// <summary>
        /// Updates the payroll number of a payroll type for a processing period. Only the key and
        /// period fields are copied into Cols, and ModificarNumNomina takes no argument, so it
        /// works from those Cols values and not from the whole record.
        /// </summary>
        public String TipoPlanilla_ModificarNumNomina(string pConexion, TRegTipoPlanilla pTipoPlanilla)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string pMensaje = "";
                if (ValidarConexion(pConexion))
                {
                    _TipoPlanilla = new WELVAVEX.Planillas.TTipoPlanilla(_Transaccion.Conexion);
                    _TipoPlanilla.Cols.Empresa = pTipoPlanilla.Empresa;
                    _TipoPlanilla.Cols.TipoPlanilla = pTipoPlanilla.TipoPlanilla;
                    // Year and month are derived from FechaDesde, not sent separately: a
                    // FechaDesde in March gives MesProceso 3 and AnoProceso equal to that date's
                    // Year, whatever month FechaHasta falls in.
                    _TipoPlanilla.Cols.AnoProceso = pTipoPlanilla.FechaDesde.Year;
                    _TipoPlanilla.Cols.MesProceso = pTipoPlanilla.FechaDesde.Month;
                    _TipoPlanilla.Cols.FechaDesde = pTipoPlanilla.FechaDesde;
                    _TipoPlanilla.Cols.FechaHasta = pTipoPlanilla.FechaHasta;
                    if (!_TipoPlanilla.ModificarNumNomina())
                    {
                        _Transaccion.RollBack();
                        pMensaje = _TipoPlanilla.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    pMensaje = "Conexión inválida";
                }
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return pMensaje;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                return ex.Message;
            }
        }
        /// <summary>
        /// Deletes a payroll type by handing the record to TTipoPlanilla.Eliminar, which decides
        /// which of its fields identify the row.
        /// </summary>
        public String TipoPlanilla_Eliminar(string pConexion, TRegTipoPlanilla pTipoPlanilla)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string pMensaje = "";
                if (ValidarConexion(pConexion))
                {
                    _TipoPlanilla = new WELVAVEX.Planillas.TTipoPlanilla(_Transaccion.Conexion);
                    if (!_TipoPlanilla.Eliminar(pTipoPlanilla))
                    {
                        _Transaccion.RollBack();
                        pMensaje = _TipoPlanilla.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    pMensaje = "Conexión inválida";
                }
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return pMensaje;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                return ex.Message;
            }
        }
        /// <summary>
        /// Reads one insurance type by id without beginning a transaction; the query runs directly
        /// on _Transaccion.Conexion. On success the data object's Cols is returned. On every
        /// failure path a fresh TRegTipoSeguro carrying only MsgError comes back, so callers check
        /// MsgError rather than null.
        /// </summary>
        public TRegTipoSeguro TipoSeguro_Consulta(string pConexion, int pid)
        {
            TRegTipoSeguro pTipo;
            try
            {
                _TipoSeguro = new WELVAVEX.Planillas.TTipoSeguro(_Transaccion.Conexion);
                if (ValidarConexion(pConexion))
                {
                    _TipoSeguro = new WELVAVEX.Planillas.TTipoSeguro(_Transaccion.Conexion);
                    // ListKey looks up by the id placed in Cols, and only its true result makes
                    // Cols the answer.
                    _TipoSeguro.Cols.id = pid;
                    if (_TipoSeguro.ListKey())
                    { pTipo = _TipoSeguro.Cols; }
                    else
                    { pTipo = new TRegTipoSeguro { MsgError = _TipoSeguro.MsgError }; }
                }
                else
                {
                    pTipo = new TRegTipoSeguro { MsgError = "Conexión inválida" };
                }
                _Transaccion.Conexion.Close();
                return pTipo;
            }
            catch (Exception ex)
            {
                // The exception is both logged with the method name as context and handed back
                // inside the record's MsgError.
                pTipo = new TRegTipoSeguro { MsgError = ex.Message };
                Metodos.Save_Msg(this, ex.Message, "TipoSeguro_Consulta ");
                return pTipo;
            }
        }
        /// <summary>
        /// Lists insurance types matching pParam. Errors come back as a list holding one
        /// TRegTipoSeguro with MsgError set, so a caller must inspect MsgError to tell an error
        /// item from a single real row. An empty list can only come from a successful Listar whose
        /// ColsList is empty.
        /// </summary>
        public List<TRegTipoSeguro> TipoSeguro_Listar(string pConexion, ParamFilter pParam)
        {
            List<TRegTipoSeguro> Cols = new List<TRegTipoSeguro>();
            try
            {
                if (ValidarConexion(pConexion))
                {
                    _TipoSeguro = new WELVAVEX.Planillas.TTipoSeguro(_Transaccion.Conexion);
                    if (_TipoSeguro.Listar(pParam))
                    {
                        // The data object's own list replaces the empty list created above.
                        Cols = _TipoSeguro.ColsList;
                    }
                    else
                    { Cols.Add(new TRegTipoSeguro { MsgError = _TipoSeguro.MsgError }); }
                }
                else
                {
                    Cols.Add(new TRegTipoSeguro { MsgError = "Conexión inválida" });
                }
                _Transaccion.Conexion.Close();
                return Cols;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                Cols.Add(new TRegTipoSeguro { MsgError = ex.Message });
                Metodos.Save_Msg(this, ex.Message, "TipoSeguro_Listar ");
                return Cols;
            }
        }
        /// <summary>
        /// Inserts an insurance type and, on success, returns its id as text, read from Cols.id
        /// after Guardar: an id of 7 returns "7". On failure it returns MsgError, the
        /// invalid-connection notice or the exception message, so one string carries both outcomes.
        /// </summary>
        public String TipoSeguro_Guardar(string pConexion, TRegTipoSeguro pTipoSeguro)
        {
            try
            {
                _Transaccion.BeginTransaction();

                string pMensaje = "";
                if (ValidarConexion(pConexion))
                {
                    _TipoSeguro = new WELVAVEX.Planillas.TTipoSeguro(_Transaccion.Conexion);
                    // Guardar takes no argument, so the record reaches the data layer by being set
                    // as Cols first.
                    _TipoSeguro.Cols = pTipoSeguro;
                    if (!_TipoSeguro.Guardar())
                    {
                        _Transaccion.RollBack();
                        // Returning here leaves the method before the Commit below, after rolling
                        // back.
                        return pMensaje = _TipoSeguro.MsgError;
                    }
                    // The id is read only after a successful Guardar, so it is the value Cols
                    // holds at that point.
                    pMensaje = _TipoSeguro.Cols.id.ToString();
                }
                else
                {
                    _Transaccion.RollBack();
                    return pMensaje = "Conexión inválida";
                }

                // Commit is reached only when Guardar succeeded, since both failure branches
                // return early.
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return pMensaje;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                Metodos.Save_Msg(this, ex.Message, "TipoSeguro_Guardar ");
                return ex.Message;
            }
        }
        /// <summary>
        /// Updates an insurance type from the full record set into Cols. It returns an empty string
        /// on success, unlike TipoSeguro_Guardar, which returns the id.
        /// </summary>
        public String TipoSeguro_Modificar(string pConexion, TRegTipoSeguro pTipoSeguro)
        {
            try
            {
                _Transaccion.BeginTransaction();

                string pMensaje = "";
                if (ValidarConexion(pConexion))
                {
                    _TipoSeguro = new WELVAVEX.Planillas.TTipoSeguro(_Transaccion.Conexion);
                    _TipoSeguro.Cols = pTipoSeguro;
                    if (!_TipoSeguro.Modificar())
                    {
                        _Transaccion.RollBack();
                        return pMensaje = _TipoSeguro.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return pMensaje = "Conexión inválida";
                }

                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return pMensaje;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                Metodos.Save_Msg(this, ex.Message, "TipoSeguro_Modificar ");
                return ex.Message;
            }
        }
        /// <summary>
        /// Deletes the insurance type with the given id. Only Cols.id is set before Eliminar, and
        /// an empty return means the delete was committed.
        /// </summary>
        public String TipoSeguro_Eliminar(string pConexion, int pid)
        {
            try
            {
                _Transaccion.BeginTransaction();

                string pMensaje = "";
                if (ValidarConexion(pConexion))
                {
                    _TipoSeguro = new WELVAVEX.Planillas.TTipoSeguro(_Transaccion.Conexion);
                    _TipoSeguro.Cols.id = pid;
                    if (!_TipoSeguro.Eliminar())
                    {
                        _Transaccion.RollBack();
                        return pMensaje = _TipoSeguro.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return pMensaje = "Conexión inválida";
                }
                // Reaching Commit means Eliminar returned true; both failure branches have already
                // returned.
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return pMensaje;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                Metodos.Save_Msg(this, ex.Message, "TipoSeguro_Eliminar ");
                return ex.Message;
            }
        }
        /// <summary>
        /// Runs TPlanillas.GenerarDedNoAplicadas for one payroll run identified by Empresa,
        /// TipoPlanilla and NumNomina, then records it twice, as a TAudit entry and a TAuditoria
        /// movement. All three writes share the transaction. The first false result rolls back and
        /// returns that object's MsgError; an empty string means everything was committed.
        /// </summary>
        public String GenerarDedNoAplicadas(string pConexion,TRegPlanilla pParametros) {
            try {
                _Transaccion.BeginTransaction();
                string pMensaje = "";
                if (ValidarConexion(pConexion)) {
                    _Planilla = new WELVAVEX.Planillas.TPlanillas(_Transaccion.Conexion);
                    _Planilla.Cols.Empresa = pParametros.Empresa;
                    _Planilla.Cols.TipoPlanilla = pParametros.TipoPlanilla;
                    _Planilla.Cols.NumNomina = pParametros.NumNomina;
                    // The process runs before any audit record is written, so audit entries are
                    // created only after the process call returns true.
                    if (!_Planilla.GenerarDedNoAplicadas()) {
                        _Transaccion.RollBack();
                        return pMensaje = _Planilla.MsgError;
                    }

                    // TAudit is built on the same connection, so its entry belongs to the
                    // transaction holding the process results.
                    _Audit = new WELVAVEX.Planillas.TAudit(_Transaccion.Conexion);
                    _Audit.Cols.Type = "I";
                    // The entry carries the table label and the composite key with empty field,
                    // old and new values, and EsProceso set to true.
                    _Audit.Cols.TableName = "DEDNOAPLICA";
                    _Audit.Cols.PrimaryKeyField = "Empresa|TipoPlanilla|NumNomina";
                    // The key value joins the three parameters with "|" in the same order as
                    // PrimaryKeyField; Empresa 1, TipoPlanilla 3 and NumNomina 12 give "1|3|12".
                    _Audit.Cols.PrimaryKeyValue = pParametros.Empresa.ToString() + "|" 
                        + pParametros.TipoPlanilla.ToString() + "|" + pParametros.NumNomina.ToString();
                    _Audit.Cols.FieldName = string.Empty;
                    _Audit.Cols.OldValue = string.Empty;
                    _Audit.Cols.NewValue = string.Empty;
                    _Audit.Cols.Usuario_ID = pParametros.Usuario_ID;
                    _Audit.Cols.Module = pParametros.Modulo;
                    _Audit.Cols.EsProceso = true;
                    if (!_Audit.Guardar()) {
                        _Transaccion.RollBack();
                        return pMensaje = _Audit.MsgError;
                    }
                    TRegTipoPlanilla _TipoPlanilla1 = new TRegTipoPlanilla();
                    _TipoPlanilla1.Empresa = pParametros.Empresa;
                    _TipoPlanilla1.TipoPlanilla = pParametros.TipoPlanilla;
                    _TipoPlanilla = new WELVAVEX.Planillas.TTipoPlanilla(_Transaccion.Conexion);
                    _TipoPlanilla.Cols.Empresa = pParametros.Empresa;
                    _TipoPlanilla.Cols.TipoPlanilla = pParametros.TipoPlanilla;
                    // Descripcion and NumNomina for the movement comment below are read from Cols
                    // after this ListKey on Empresa and TipoPlanilla.
                    _TipoPlanilla.ListKey();
                    // The TAuditoria movement is written only after the TAudit entry succeeded,
                    // with the company, the code "DEDNOAPLICA" and the user id.
                    _Auditoria = new WELVAVEX.Planillas.TAuditoria( _Transaccion.Conexion);
                    _Auditoria.Cols.Empresa = pParametros.Empresa;
                    _Auditoria.Cols.Movimiento = "DEDNOAPLICA";
                    _Auditoria.Cols.Usuario = pParametros.Usuario_ID;
                    // The comment joins the type's description and its NumNomina: a Descripcion
                    // "Semanal" with NumNomina 12 yields "Semanal: 12". This NumNomina comes from
                    // the stored payroll type, not from pParametros.
                    _Auditoria.Cols.Comentario = _TipoPlanilla.Cols.Descripcion +": " +_TipoPlanilla.Cols.NumNomina.ToString();
                    if (!_Auditoria.Guardar()) {
                        _Transaccion.RollBack();
                        return pMensaje = _Auditoria.MsgError;
                    }
                } else {
                    _Transaccion.RollBack();
                    return pMensaje = "Conexión inválida";
                }
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return pMensaje;
            } catch (Exception ex) {

                // The rollback undoes the process and any audit already written, and the exception
                // is logged under the method name before its message is returned.
                _Transaccion.RollBack();
                Metodos.Save_Msg(this, ex.Message, "GenerarDedNoAplicadas ");
                return  ex.Message;
            }
        }
        /// <summary>
        /// Same sequence as GenerarDedNoAplicadas for TPlanillas.GenerarAdelanto: the run key goes
        /// into Cols, then a TAudit entry and a TAuditoria movement, both labelled "ADELANTO",
        /// follow. They are committed together or rolled back at the first false result.
        /// </summary>
        public String GenerarAdelanto(string pConexion, TRegPlanilla pParametros)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string pMensaje = "";
                if (ValidarConexion(pConexion))
                {
                    _Planilla = new WELVAVEX.Planillas.TPlanillas(_Transaccion.Conexion);
                    _Planilla.Cols.Empresa = pParametros.Empresa;
                    _Planilla.Cols.TipoPlanilla = pParametros.TipoPlanilla;
                    _Planilla.Cols.NumNomina = pParametros.NumNomina;
                    if (!_Planilla.GenerarAdelanto())
                    {
                        _Transaccion.RollBack();
                        return pMensaje = _Planilla.MsgError;
                    }

                    _Audit = new WELVAVEX.Planillas.TAudit(_Transaccion.Conexion);
                    _Audit.Cols.Type = "I";
                    _Audit.Cols.TableName = "ADELANTO";
                    _Audit.Cols.PrimaryKeyField = "Empresa|TipoPlanilla|NumNomina";
                    _Audit.Cols.PrimaryKeyValue = pParametros.Empresa.ToString() + "|"
                        + pParametros.TipoPlanilla.ToString() + "|" + pParametros.NumNomina.ToString();
                    _Audit.Cols.FieldName = string.Empty;
                    _Audit.Cols.OldValue = string.Empty;
                    _Audit.Cols.NewValue = string.Empty;
                    _Audit.Cols.Usuario_ID = pParametros.Usuario_ID;
                    _Audit.Cols.Module = pParametros.Modulo;
                    _Audit.Cols.EsProceso = true;
                    if (!_Audit.Guardar())
                    {
                        _Transaccion.RollBack();
                        return pMensaje = _Audit.MsgError;
                    }
                    TRegTipoPlanilla _TipoPlanilla1 = new TRegTipoPlanilla();
                    _TipoPlanilla1.Empresa = pParametros.Empresa;
                    _TipoPlanilla1.TipoPlanilla = pParametros.TipoPlanilla;
                    _TipoPlanilla = new WELVAVEX.Planillas.TTipoPlanilla(_Transaccion.Conexion);
                    _TipoPlanilla.Cols.Empresa = pParametros.Empresa;
                    _TipoPlanilla.Cols.TipoPlanilla = pParametros.TipoPlanilla;
                    // As in GenerarDedNoAplicadas, the payroll type is read again only to build
                    // the movement comment.
                    _TipoPlanilla.ListKey();

                    _Auditoria = new WELVAVEX.Planillas.TAuditoria(_Transaccion.Conexion); 
                    _Auditoria.Cols.Empresa = pParametros.Empresa;
                    _Auditoria.Cols.Movimiento = "ADELANTO";
                    _Auditoria.Cols.Usuario = pParametros.Usuario_ID;
                    _Auditoria.Cols.Comentario = _TipoPlanilla.Cols.Descripcion + ": " + _TipoPlanilla.Cols.NumNomina.ToString();
                    if (!_Auditoria.Guardar())
                    {
                        _Transaccion.RollBack();
                        return pMensaje = _Auditoria.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return pMensaje = "Conexión inválida";
                }
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return pMensaje;
            }
            catch (Exception ex)
            {

                _Transaccion.RollBack();
                Metodos.Save_Msg(this, ex.Message, "GenerarAdelanto ");
                return ex.Message;
            }
        }
        /// <summary>
        /// Runs TPlanillas.GenerarAguinaldo for one run over a month range. Besides the run key,
        /// the start and end year and month and the user id go into Cols, and the same range is
        /// folded into the audit key.
        /// </summary>
        public String GenerarAguinaldo(string pConexion, TRegPlanilla pParametros)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string pMensaje = "";
                if (ValidarConexion(pConexion))
                {
                    _Planilla = new WELVAVEX.Planillas.TPlanillas(_Transaccion.Conexion);
                    _Planilla.Cols.Empresa = pParametros.Empresa;
                    _Planilla.Cols.TipoPlanilla = pParametros.TipoPlanilla;
                    _Planilla.Cols.NumNomina = pParametros.NumNomina;
                    // The range arrives as separate start and end year/month pairs, and this layer
                    // applies no validation to them.
                    _Planilla.Cols.AnoIni = pParametros.AnoIni;
                    _Planilla.Cols.MesIni = pParametros.MesIni;
                    _Planilla.Cols.AnoFin = pParametros.AnoFin;
                    _Planilla.Cols.MesFin = pParametros.MesFin;
                    _Planilla.Cols.Usuario_ID = pParametros.Usuario_ID;
                    // GenerarAguinaldo also receives Usuario_ID through Cols, which
                    // GenerarDedNoAplicadas and GenerarAdelanto do not pass to TPlanillas.
                    if (!_Planilla.GenerarAguinaldo())
                    {
                        _Transaccion.RollBack();
                        return pMensaje = _Planilla.MsgError;
                    }
                    _Audit = new WELVAVEX.Planillas.TAudit(_Transaccion.Conexion);
                    _Audit.Cols.Type = "I";
                    _Audit.Cols.TableName = "CALCULO AGUINALDO";
                    _Audit.Cols.PrimaryKeyField = "Empresa|TipoPlanilla|NumNomina|MesIni|AnoIni| MesFin|AnoFin|";
                    // Seven values are joined with "|" in the order Empresa, TipoPlanilla,
                    // NumNomina, MesIni, AnoIni, MesFin, AnoFin, month before year at each end:
                    // months 1 to 6 for run 12 of type 3 in company 1 give
                    // "1|3|12|1|AnoIni|6|AnoFin" with the years in place.
                    _Audit.Cols.PrimaryKeyValue = pParametros.Empresa.ToString() + "|"
                        + pParametros.TipoPlanilla.ToString() + "|" + pParametros.NumNomina.ToString() + "|" + pParametros.MesIni.ToString()
                        + "|" + pParametros.AnoIni.ToString() + "|" + pParametros.MesFin.ToString() + "|" + pParametros.AnoFin.ToString();
                    _Audit.Cols.FieldName = string.Empty;
                    _Audit.Cols.OldValue = string.Empty;
                    _Audit.Cols.NewValue = string.Empty;
                    _Audit.Cols.Usuario_ID = pParametros.Usuario_ID;
                    _Audit.Cols.Module = pParametros.Modulo;
                    _Audit.Cols.EsProceso = true;
                    if (!_Audit.Guardar())
                    {
                        _Transaccion.RollBack();
                        return pMensaje = _Audit.MsgError;
                    }
                    TRegTipoPlanilla _TipoPlanilla1 = new TRegTipoPlanilla();
                    _TipoPlanilla1.Empresa = pParametros.Empresa;
                    _TipoPlanilla1.TipoPlanilla = pParametros.TipoPlanilla;
                    _TipoPlanilla = new WELVAVEX.Planillas.TTipoPlanilla(_Transaccion.Conexion);
                    _TipoPlanilla.Cols.Empresa = pParametros.Empresa;
                    _TipoPlanilla.Cols.TipoPlanilla = pParametros.TipoPlanilla;
                    _TipoPlanilla.ListKey();

                    _Auditoria = new WELVAVEX.Planillas.TAuditoria(_Transaccion.Conexion); ;
                    _Auditoria.Cols.Empresa = pParametros.Empresa;
                    // The movement code "CALCAGUINAL" differs from the TAudit label "CALCULO
                    // AGUINALDO" set above, so each audit store is searched by its own text.
                    _Auditoria.Cols.Movimiento = "CALCAGUINAL";
                    _Auditoria.Cols.Usuario = pParametros.Usuario_ID;
                    _Auditoria.Cols.Comentario = _TipoPlanilla.Cols.Descripcion + ": " + _TipoPlanilla.Cols.NumNomina.ToString();
                    if (!_Auditoria.Guardar())
                    {
                        _Transaccion.RollBack();
                        return pMensaje = _Auditoria.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return pMensaje = "Conexión inválida";
                }
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return pMensaje;
            }
            catch (Exception ex)
            {

                _Transaccion.RollBack();
                Metodos.Save_Msg(this, ex.Message, "GenerarAguinaldo ");
                return ex.Message;
            }
        }
        /// <summary>
        /// Parallels GenerarAguinaldo step by step: the same month range and user id go into Cols,
        /// and the audit key carries the same seven values. Only the process call, the TAudit label
        /// and the movement code differ.
        /// </summary>
        public String GenerarBono14(string pConexion, TRegPlanilla pParametros)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string pMensaje = "";
                if (ValidarConexion(pConexion))
                {
                    _Planilla = new WELVAVEX.Planillas.TPlanillas(_Transaccion.Conexion);
                    _Planilla.Cols.Empresa = pParametros.Empresa;
                    _Planilla.Cols.TipoPlanilla = pParametros.TipoPlanilla;
                    _Planilla.Cols.NumNomina = pParametros.NumNomina;
                    _Planilla.Cols.AnoIni = pParametros.AnoIni;
                    _Planilla.Cols.MesIni = pParametros.MesIni;
                    _Planilla.Cols.AnoFin = pParametros.AnoFin;
                    _Planilla.Cols.MesFin = pParametros.MesFin;
                    _Planilla.Cols.Usuario_ID = pParametros.Usuario_ID;
                    if (!_Planilla.GenerarBono14())
                    {
                        _Transaccion.RollBack();
                        return pMensaje = _Planilla.MsgError;
                    }
                    _Audit = new WELVAVEX.Planillas.TAudit(_Transaccion.Conexion);
                    _Audit.Cols.Type = "I";
                    // The label "CALCULO BONO14" and the movement code "CALCBONO14" below are the
                    // only audit values that set these entries apart from the aguinaldo ones.
                    _Audit.Cols.TableName = "CALCULO BONO14";
                    _Audit.Cols.PrimaryKeyField = "Empresa|TipoPlanilla|NumNomina|MesIni|AnoIni| MesFin|AnoFin|";
                    _Audit.Cols.PrimaryKeyValue = pParametros.Empresa.ToString() + "|"
                        + pParametros.TipoPlanilla.ToString() + "|" + pParametros.NumNomina.ToString() + "|" + pParametros.MesIni.ToString()
                        + "|" + pParametros.AnoIni.ToString() + "|" + pParametros.MesFin.ToString() + "|" + pParametros.AnoFin.ToString();
                    _Audit.Cols.FieldName = string.Empty;
                    _Audit.Cols.OldValue = string.Empty;
                    _Audit.Cols.NewValue = string.Empty;
                    _Audit.Cols.Usuario_ID = pParametros.Usuario_ID;
                    _Audit.Cols.Module = pParametros.Modulo;
                    _Audit.Cols.EsProceso = true;
                    if (!_Audit.Guardar())
                    {
                        _Transaccion.RollBack();
                        return pMensaje = _Audit.MsgError;
                    }
                    TRegTipoPlanilla _TipoPlanilla1 = new TRegTipoPlanilla();
                    _TipoPlanilla1.Empresa = pParametros.Empresa;
                    _TipoPlanilla1.TipoPlanilla = pParametros.TipoPlanilla;
                    _TipoPlanilla = new WELVAVEX.Planillas.TTipoPlanilla(_Transaccion.Conexion);
                    _TipoPlanilla.Cols.Empresa = pParametros.Empresa;
                    _TipoPlanilla.Cols.TipoPlanilla = pParametros.TipoPlanilla;
                    _TipoPlanilla.ListKey();

                    _Auditoria = new WELVAVEX.Planillas.TAuditoria( _Transaccion.Conexion);
                    _Auditoria.Cols.Empresa = pParametros.Empresa;
                    _Auditoria.Cols.Movimiento = "CALCBONO14";
                    _Auditoria.Cols.Usuario = pParametros.Usuario_ID;
                    _Auditoria.Cols.Comentario = _TipoPlanilla.Cols.Descripcion + ": " + _TipoPlanilla.Cols.NumNomina.ToString();
                    if (!_Auditoria.Guardar())
                    {
                        _Transaccion.RollBack();
                        return pMensaje = _Auditoria.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return pMensaje = "Conexión inválida";
                }
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return pMensaje;
            }
            catch (Exception ex)
            {

                _Transaccion.RollBack();
                Metodos.Save_Msg(this, ex.Message, "GenerarBono14 ");
                return ex.Message;
            }
        }
        /// <summary>
        /// Runs the payroll cut for one run. Along with the run key it passes FechaDesde,
        /// FechaHasta and UltimaMes, but the audit key records only Empresa, TipoPlanilla and
        /// NumNomina, so the dates are not kept in the TAudit entry.
        /// </summary>
        public String GenerarCortePlanilla(string pConexion, TRegPlanilla pParametros)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string pMensaje = "";
                if (ValidarConexion(pConexion))
                {
                    _Planilla = new WELVAVEX.Planillas.TPlanillas(_Transaccion.Conexion);
                    _Planilla.Cols.Empresa = pParametros.Empresa;
                    _Planilla.Cols.TipoPlanilla = pParametros.TipoPlanilla;
                    _Planilla.Cols.NumNomina = pParametros.NumNomina;
                    _Planilla.Cols.FechaDesde = pParametros.FechaDesde;
                    _Planilla.Cols.FechaHasta = pParametros.FechaHasta;
                    _Planilla.Cols.UltimaMes = pParametros.UltimaMes;

                    // GenerarCortePlanilla must succeed before any audit is written; a false
                    // result rolls back and returns its MsgError.
                    if (!_Planilla.GenerarCortePlanilla())
                    {
                        _Transaccion.RollBack();
                        return pMensaje = _Planilla.MsgError;
                    }
                    _Audit = new WELVAVEX.Planillas.TAudit(_Transaccion.Conexion);
                    _Audit.Cols.Type = "I";
                    // Here the TAudit label and the TAuditoria movement code are the same text,
                    // "CORTEPLA".
                    _Audit.Cols.TableName = "CORTEPLA";
                    _Audit.Cols.PrimaryKeyField = "Empresa|TipoPlanilla|NumNomina";
                    _Audit.Cols.PrimaryKeyValue = pParametros.Empresa.ToString() + "|"
                        + pParametros.TipoPlanilla.ToString() + "|" + pParametros.NumNomina.ToString();
                    _Audit.Cols.FieldName = string.Empty;
                    _Audit.Cols.OldValue = string.Empty;
                    _Audit.Cols.NewValue = string.Empty;
                    _Audit.Cols.Usuario_ID = pParametros.Usuario_ID;
                    _Audit.Cols.Module = pParametros.Modulo;
                    _Audit.Cols.EsProceso = true;
                    if (!_Audit.Guardar())
                    {
                        _Transaccion.RollBack();
                        return pMensaje = _Audit.MsgError;
                    }
                    TRegTipoPlanilla _TipoPlanilla1 = new TRegTipoPlanilla();
                    _TipoPlanilla1.Empresa = pParametros.Empresa;
                    _TipoPlanilla1.TipoPlanilla = pParametros.TipoPlanilla;
                    _TipoPlanilla = new WELVAVEX.Planillas.TTipoPlanilla(_Transaccion.Conexion);
                    _TipoPlanilla.Cols.Empresa = pParametros.Empresa;
                    _TipoPlanilla.Cols.TipoPlanilla = pParametros.TipoPlanilla;
                    _TipoPlanilla.ListKey();

                    _Auditoria = new WELVAVEX.Planillas.TAuditoria(_Transaccion.Conexion); ;
                    _Auditoria.Cols.Empresa = pParametros.Empresa;
                    _Auditoria.Cols.Movimiento = "CORTEPLA";
                    _Auditoria.Cols.Usuario = pParametros.Usuario_ID;
                    _Auditoria.Cols.Comentario = _TipoPlanilla.Cols.Descripcion + ": " + _TipoPlanilla.Cols.NumNomina.ToString();
                    if (!_Auditoria.Guardar())
                    {
                        _Transaccion.RollBack();
                        return pMensaje = _Auditoria.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return pMensaje = "Conexión inválida";
                }
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return pMensaje;
            }
            catch (Exception ex)
            {

                _Transaccion.RollBack();
                Metodos.Save_Msg(this, ex.Message, "GenerarCortePlanilla");
                return ex.Message;
            }
        }
        /// <summary>
        /// Calculates a payroll for Empresa and TipoPlanilla using Periodicidad and UltimaMes.
        /// NumNomina is not given to TPlanillas here, yet the TAudit key is still built from
        /// pParametros.NumNomina, so that part of the key is whatever the caller sent.
        /// </summary>
        public String GenerarPlanilla(string pConexion, TRegPlanilla pParametros)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string pMensaje = "";
                if (ValidarConexion(pConexion))
                {
                    _Planilla = new WELVAVEX.Planillas.TPlanillas(_Transaccion.Conexion);
                    _Planilla.Cols.Empresa = pParametros.Empresa;
                    _Planilla.Cols.TipoPlanilla = pParametros.TipoPlanilla;
                    _Planilla.Cols.Periodicidad = pParametros.Periodicidad;
                    _Planilla.Cols.UltimaMes = pParametros.UltimaMes;
                    // GenerarPlanilla works only from the four Cols values set just above.
                    if (!_Planilla.GenerarPlanilla())
                    {
                        _Transaccion.RollBack();
                        return pMensaje = _Planilla.MsgError;
                    }
                    _Audit = new WELVAVEX.Planillas.TAudit(_Transaccion.Conexion);
                    _Audit.Cols.Type = "I";
                    _Audit.Cols.TableName = "CALCPLANILLA";
                    _Audit.Cols.PrimaryKeyField = "Empresa|TipoPlanilla|NumNomina";
                    _Audit.Cols.PrimaryKeyValue = pParametros.Empresa.ToString() + "|"
                        + pParametros.TipoPlanilla.ToString() + "|" + pParametros.NumNomina.ToString();
                    _Audit.Cols.FieldName = string.Empty;
                    _Audit.Cols.OldValue = string.Empty;
                    _Audit.Cols.NewValue = string.Empty;
                    _Audit.Cols.Usuario_ID = pParametros.Usuario_ID;
                    _Audit.Cols.Module = pParametros.Modulo;
                    _Audit.Cols.EsProceso = true;
                    if (!_Audit.Guardar())
                    {
                        _Transaccion.RollBack();
                        return pMensaje = _Audit.MsgError;
                    }
                    TRegTipoPlanilla _TipoPlanilla1 = new TRegTipoPlanilla();
                    _TipoPlanilla1.Empresa = pParametros.Empresa;
                    _TipoPlanilla1.TipoPlanilla = pParametros.TipoPlanilla;
                    _TipoPlanilla = new WELVAVEX.Planillas.TTipoPlanilla(_Transaccion.Conexion);
                    _TipoPlanilla.Cols.Empresa = pParametros.Empresa;
                    _TipoPlanilla.Cols.TipoPlanilla = pParametros.TipoPlanilla;
                    // The movement comment takes NumNomina from the payroll type read here,
                    // independently of the pParametros.NumNomina written into the TAudit key.
                    _TipoPlanilla.ListKey();

                    _Auditoria = new WELVAVEX.Planillas.TAuditoria(_Transaccion.Conexion); ;
                    _Auditoria.Cols.Empresa = pParametros.Empresa;
                    _Auditoria.Cols.Movimiento = "CALCPLANILLA";
                    _Auditoria.Cols.Usuario = pParametros.Usuario_ID;
                    _Auditoria.Cols.Comentario = _TipoPlanilla.Cols.Descripcion + ": " + _TipoPlanilla.Cols.NumNomina.ToString();
                    if (!_Auditoria.Guardar())
                    {
                        _Transaccion.RollBack();
                        return pMensaje = _Auditoria.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return pMensaje = "Conexión inválida";
                }
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return pMensaje;
            }
            catch (Exception ex)
            {

                // The rollback covers the calculation and both audit writes, and the exception is
                // logged under "GenerarPlanilla " before its message is returned.
                _Transaccion.RollBack();
                Metodos.Save_Msg(this, ex.Message, "GenerarPlanilla ");
                return ex.Message;
            }
        }
        #endregion
    }
}
