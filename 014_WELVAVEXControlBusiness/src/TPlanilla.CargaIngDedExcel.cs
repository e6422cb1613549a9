/*
 * Wraps table-access objects for category records, load batches (CargaIngDedExcel) with their
 * detail rows, check listings and office account rows, and returns records or text outcomes
 * instead of letting exceptions reach the caller. Each method checks the connection string with
 * ValidarConexion, builds a fresh table object on _Transaccion.Conexion, copies keys or a whole
 * record into its Cols, and calls one operation whose bool result decides the outcome. Write
 * methods open a transaction first and end every path with Commit or RollBack; read methods open
 * none. The table-object fields and _Transaccion are instance state that each call overwrites, so
 * overlapping calls on one TPlanilla instance would replace each other's objects. Reads report
 * problems in a record's MsgError, and writes report them as the returned string.
 */
using WELVAVEX.AccesoTablas;
using WELVAVEX.Mensajes;
using WELVAVEX.Planillas;
using System;
using System.Collections.Generic;

namespace WELVAVEX.ControlBusiness
{
    public partial class TPlanilla : TControlBusiness
    {
        /// <summary>
        /// Inserts a category inside a transaction and returns text either way: the id Guardar
        /// leaves in Cols (e.g. "15") on success, or the table object's MsgError, "Conexión
        /// inválida" or an exception message on failure. Callers cannot tell the two apart from the
        /// type alone.
        /// </summary>
        public string Categoria_Guardar(string pConexion, TRegCategoria pCategoria)
        {
            try
            {
                // The transaction starts before the connection string is validated, which is why
                // the invalid-connection branch below must also call RollBack.
                _Transaccion.BeginTransaction();
                string vRespuesta = "";
                // ValidarConexion receives the caller's connection string, and its bool decides
                // between the real work and the literal error text.
                if (ValidarConexion(pConexion))
                {
                    // Binding the table object to the transaction's connection makes Guardar run
                    // inside the transaction opened above. This also replaces whatever _Categoria
                    // an earlier call left behind.
                    _Categoria = new TCategoria(_Transaccion.Conexion);
                    _Categoria.Cols = pCategoria;
                    // A false result rolls back and returns the table object's MsgError. The
                    // assignment inside the return only passes that text through.
                    if (!_Categoria.Guardar())
                    {
                        _Transaccion.RollBack();
                        return vRespuesta = _Categoria.MsgError;
                    }
                    // This is read only after Guardar returned true, so the text returned is the
                    // id Cols holds once the insert succeeded.
                    vRespuesta = _Categoria.Cols.id.ToString();
                }
                else
                {
                    _Transaccion.RollBack();
                    return vRespuesta = "Conexión inválida";
                }
                // Commit precedes Close, so the insert is made permanent before the connection is
                // released.
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return vRespuesta;
            }
            catch (Exception ex)
            {
                // Any exception rolls back, is logged through Metodos.Save_Msg under the
                // method-name tag, and has its message returned, so the caller gets text rather
                // than the exception.
                _Transaccion.RollBack();
                Metodos.Save_Msg(this, ex.Message, "Categoria_Guardar ");
                return ex.Message;
            }
        }
        /// <summary>
        /// Updates a category in a transaction. On success nothing is ever assigned to vRespuesta,
        /// so the empty string signals success and any non-empty result is error text.
        /// </summary>
        public string Categoria_Modificar(string pConexion, TRegCategoria pCategoria)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string vRespuesta = "";
                if (ValidarConexion(pConexion))
                {
                    _Categoria = new TCategoria(_Transaccion.Conexion);
                    _Categoria.Cols = pCategoria;
                    // Unlike Guardar, no value is read back from Cols after Modificar, because the
                    // caller already holds the record it sent.
                    if (!_Categoria.Modificar())
                    {
                        _Transaccion.RollBack();
                        return vRespuesta = _Categoria.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return vRespuesta = "Conexión inválida";
                }
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return vRespuesta;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                Metodos.Save_Msg(this, ex.Message, "Categoria_Modificar ");
                return ex.Message;
            }
        }
        /// <summary>
        /// Deletes category pid in a transaction, recording pUsuario in Usuario_Modifica before
        /// Eliminar runs. As with Modificar, an empty result means success.
        /// </summary>
        public string Categoria_Eliminar(string pConexion, int pid, string pUsuario)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string vRespuesta = "";
                if (ValidarConexion(pConexion))
                {
                    _Categoria = new TCategoria(_Transaccion.Conexion);
                    // Only the key and the acting user are set here. The other Cols fields keep
                    // whatever a newly built TCategoria holds.
                    _Categoria.Cols.id = pid;
                    _Categoria.Cols.Usuario_Modifica = pUsuario;
                    if (!_Categoria.Eliminar())
                    {
                        _Transaccion.RollBack();
                        return vRespuesta = _Categoria.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return vRespuesta = "Conexión inválida";
                }
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return vRespuesta;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                Metodos.Save_Msg(this, ex.Message, "Categoria_Eliminar ");
                return ex.Message;
            }
        }

        /// <summary>
        /// Reads one batch header by company and ID without a transaction. There are three
        /// outcomes: the found record; a blank record with MsgError set on an invalid connection or
        /// exception; or a blank record with an empty MsgError when ListKey returns false.
        /// </summary>
        public TRegCargaIngDedExcel CargaIngDedExcel_Consulta(string pConexion, int pEmpresa, int pID)
        {
            TRegCargaIngDedExcel vCargaIngDedExcel = new TRegCargaIngDedExcel();
            try
            {
                // When the connection is valid this instance is replaced by the one built below.
                // On the invalid branch it is never read, because that branch uses a literal
                // message.
                _CargaIngDedExcel = new TCargaIngDedExcel(_Transaccion.Conexion);
                if (ValidarConexion(pConexion))
                {
                    _CargaIngDedExcel = new TCargaIngDedExcel(_Transaccion.Conexion);
                    _CargaIngDedExcel.Cols.Empresa = pEmpresa;
                    _CargaIngDedExcel.Cols.ID = pID;
                    // When ListKey finds nothing, vCargaIngDedExcel stays the blank record created
                    // at the top. A not-found key is then told apart from an error only by its
                    // empty MsgError.
                    if (_CargaIngDedExcel.ListKey()) 
                        vCargaIngDedExcel = _CargaIngDedExcel.Cols;
                }
                else vCargaIngDedExcel = new TRegCargaIngDedExcel() { MsgError = "Conexión inválida" };
                _Transaccion.Conexion.Close();
                return vCargaIngDedExcel;
            }
            catch (Exception ex)
            {
                // The exception path discards any partly filled record and returns a new one that
                // holds only the message.
                vCargaIngDedExcel = new TRegCargaIngDedExcel() { MsgError = ex.Message };
                Metodos.Save_Msg(this, ex.Message, "CargaIngDedExcel_Consulta ");
                return vCargaIngDedExcel;
            }
        }
		
		/// <summary>
		/// Returns the rows that ExistenEmpleadosIngDeduccion loads into ColsList for one batch,
		/// and an empty list when it returns false. An invalid connection or an exception yields a
		/// one-element list whose only entry carries MsgError, so callers must check that entry
		/// before treating the list as data.
		/// </summary>
		public List<TRegCargaIngDedExcel> CargaIngDedExcel_ExistenEmpleadosIngDeduccion(string pConexion, int pEmpresa, int pID)
        {
            List<TRegCargaIngDedExcel> vListCargaIngDedExcel = new List<TRegCargaIngDedExcel>();
            try
            {
                _CargaIngDedExcel = new TCargaIngDedExcel(_Transaccion.Conexion);
                if (ValidarConexion(pConexion))
                {
                    _CargaIngDedExcel = new TCargaIngDedExcel(_Transaccion.Conexion);
                    _CargaIngDedExcel.Cols.Empresa = pEmpresa;
                    _CargaIngDedExcel.Cols.ID= pID;
                    // Only Empresa and ID are set, so the query is scoped to one batch of one
                    // company.
                    if (_CargaIngDedExcel.ExistenEmpleadosIngDeduccion())
                        vListCargaIngDedExcel = _CargaIngDedExcel.ColsList;
                }
                else vListCargaIngDedExcel.Add(new TRegCargaIngDedExcel() { MsgError = "Conexión inválida" });
                _Transaccion.Conexion.Close();
                return vListCargaIngDedExcel;
            }
            catch (Exception ex)
            {
                vListCargaIngDedExcel.Add(new TRegCargaIngDedExcel() { MsgError = ex.Message });
                // Logged under the CargaIngDedExcel_Consulta tag, the same tag used by Consulta
                // and both ListaArchivos overloads, so log entries from these four methods share
                // one label.
                Metodos.Save_Msg(this, ex.Message, "CargaIngDedExcel_Consulta ");
                return vListCargaIngDedExcel;
            }
        }
		
		/// <summary>
		/// Lists a company's batch files through ListaArchivos with only Cols.Empresa set. A false
		/// result yields an empty list with no error entry.
		/// </summary>
		public List<TRegCargaIngDedExcel> CargaIngDedExcel_ListaArchivos(string pConexion, int pEmpresa)
        {
            List<TRegCargaIngDedExcel> vListCargaIngDedExcel = new List<TRegCargaIngDedExcel>();
            try
            {
                // This instance is built before validation because the invalid-connection branch
                // below reads its MsgError. Without it, that branch would read whatever object an
                // earlier call left in the field, or throw if there was none.
                _CargaIngDedExcel = new TCargaIngDedExcel(_Transaccion.Conexion);
                if (ValidarConexion(pConexion))
                {
                    _CargaIngDedExcel = new TCargaIngDedExcel(_Transaccion.Conexion);
                    _CargaIngDedExcel.Cols.Empresa = pEmpresa;
                    if (_CargaIngDedExcel.ListaArchivos())
                        vListCargaIngDedExcel = _CargaIngDedExcel.ColsList;
                }
                else vListCargaIngDedExcel.Add(new TRegCargaIngDedExcel() { MsgError = _CargaIngDedExcel.MsgError });
                _Transaccion.Conexion.Close();
                return vListCargaIngDedExcel;
            }
            catch (Exception ex)
            {
                vListCargaIngDedExcel.Add(new TRegCargaIngDedExcel() { MsgError = ex.Message });
                Metodos.Save_Msg(this, ex.Message, "CargaIngDedExcel_Consulta ");
                return vListCargaIngDedExcel;
            }
        }

        /// <summary>
        /// This overload filters by a date range and a status code. The filters go to ListaArchivos
        /// as arguments rather than through Cols, so Cols.Empresa is never set here.
        /// </summary>
        public List<TRegCargaIngDedExcel> CargaIngDedExcel_ListaArchivos(string pConexion, int pEmpresa, DateTime pFechaInicio, DateTime pFechaFin, short pEstado)
        {
            List<TRegCargaIngDedExcel> vListCargaIngDedExcel = new List<TRegCargaIngDedExcel>();
            try
            {
                // This is built before validation for the same reason as in the other overload:
                // the else branch reads MsgError from this instance.
                _CargaIngDedExcel = new TCargaIngDedExcel(_Transaccion.Conexion);
                if (ValidarConexion(pConexion))
                {
                    _CargaIngDedExcel = new TCargaIngDedExcel(_Transaccion.Conexion);                    
                    // A false result leaves the list empty, exactly like a query that matched no
                    // rows.
                    if (_CargaIngDedExcel.ListaArchivos(pEmpresa, pFechaInicio, pFechaFin, pEstado))
                        vListCargaIngDedExcel = _CargaIngDedExcel.ColsList;
                }
                else vListCargaIngDedExcel.Add(new TRegCargaIngDedExcel() { MsgError = _CargaIngDedExcel.MsgError });
                _Transaccion.Conexion.Close();
                return vListCargaIngDedExcel;
            }
            catch (Exception ex)
            {
                vListCargaIngDedExcel.Add(new TRegCargaIngDedExcel() { MsgError = ex.Message });
                Metodos.Save_Msg(this, ex.Message, "CargaIngDedExcel_Consulta ");
                return vListCargaIngDedExcel;
            }
        }

        /// <summary>
        /// Generic filtered listing of batch headers. Unlike the ListaArchivos methods, a false
        /// Listar result becomes a one-element list carrying MsgError, so an empty list here only
        /// ever means success with no matches.
        /// </summary>
        public List<TRegCargaIngDedExcel> CargaIngDedExcel_Listar(string pConexion, ParamFilter pParam)
        {
            List<TRegCargaIngDedExcel> vListCargaIngDedExcel = new List<TRegCargaIngDedExcel>();
            try
            {
                if (ValidarConexion(pConexion)) {
                    _CargaIngDedExcel = new TCargaIngDedExcel(_Transaccion.Conexion);
                    // ParamFilter is handed through unchanged, and TCargaIngDedExcel.Listar
                    // decides how it is applied.
                    if (_CargaIngDedExcel.Listar(pParam))
                        vListCargaIngDedExcel = _CargaIngDedExcel.ColsList;
                    else vListCargaIngDedExcel.Add(new TRegCargaIngDedExcel() { MsgError = _CargaIngDedExcel.MsgError });
                }
                else vListCargaIngDedExcel.Add(new TRegCargaIngDedExcel() { MsgError = "Conexión inválida" });
                _Transaccion.Conexion.Close();
                return vListCargaIngDedExcel;
            }
            catch (Exception ex)
            {
                // This method opens no transaction of its own, so this RollBack acts on whatever
                // state _Transaccion holds at that moment.
                _Transaccion.RollBack();
                vListCargaIngDedExcel.Add(new TRegCargaIngDedExcel() { MsgError = ex.Message });
                Metodos.Save_Msg(this, ex.Message, "CargaIngDedExcel_Listar ");
                return vListCargaIngDedExcel;
            }
        }
        /// <summary>
        /// Calls Aplicar for batch pID of pEmpresa inside one transaction, with Usuario_aplica set
        /// to pUsuario. An empty return means the change committed; what Aplicar writes is decided
        /// by TCargaIngDedExcel.
        /// </summary>
        public string CargaIngDedExcel_Aplicar(string pConexion, int pEmpresa, int pID, string pUsuario)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string vRespuesta = "";
                if (ValidarConexion(pConexion))
                {
                    _CargaIngDedExcel = new TCargaIngDedExcel(_Transaccion.Conexion);
                    _CargaIngDedExcel.Cols.Empresa = pEmpresa;
                    _CargaIngDedExcel.Cols.ID = pID;
                    // Only the key fields and the applying user are set, and Aplicar works from
                    // these three values in Cols.
                    _CargaIngDedExcel.Cols.Usuario_aplica = pUsuario;
                    if (!_CargaIngDedExcel.Aplicar())
                    {
                        _Transaccion.RollBack();
                        return vRespuesta = _CargaIngDedExcel.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return vRespuesta = "Conexión inválida";
                }
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return vRespuesta;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                // Logged under the CargaIngDedExcel_Guardar tag, so failures here and in Guardar
                // appear with the same label.
                Metodos.Save_Msg(this, ex.Message, "CargaIngDedExcel_Guardar ");
                return ex.Message;
            }
        }
        /// <summary>
        /// Inserts a batch header from a full record and returns its ID as text after commit, or
        /// error text on failure.
        /// </summary>
        public string CargaIngDedExcel_Guardar(string pConexion, TRegCargaIngDedExcel pCargaIngDedExcel)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string vRespuesta = "";
                if (ValidarConexion(pConexion))
                {
                    _CargaIngDedExcel = new TCargaIngDedExcel(_Transaccion.Conexion);
                    _CargaIngDedExcel.Cols = pCargaIngDedExcel;
                    if (!_CargaIngDedExcel.Guardar())
                    {
                        _Transaccion.RollBack();
                        return vRespuesta = _CargaIngDedExcel.MsgError;
                    }
                    // ID is read from Cols after Guardar, so the caller receives whatever value
                    // Guardar left there, e.g. "42" for a header saved with ID 42.
                    vRespuesta = _CargaIngDedExcel.Cols.ID.ToString();
                }
                else
                {
                    _Transaccion.RollBack();
                    return vRespuesta = "Conexión inválida";
                }
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return vRespuesta;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                Metodos.Save_Msg(this, ex.Message, "CargaIngDedExcel_Guardar ");
                return ex.Message;
            }
        }
        /// <summary>
        /// Updates a batch header from the full record. An empty return means the update committed.
        /// </summary>
        public string CargaIngDedExcel_Modificar(string pConexion, TRegCargaIngDedExcel pCargaIngDedExcel)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string vRespuesta = "";
                if (ValidarConexion(pConexion))
                {
                    _CargaIngDedExcel = new TCargaIngDedExcel(_Transaccion.Conexion);
                    _CargaIngDedExcel.Cols = pCargaIngDedExcel;
                    if (!_CargaIngDedExcel.Modificar())
                    {
                        _Transaccion.RollBack();
                        return vRespuesta = _CargaIngDedExcel.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return vRespuesta = "Conexión inválida";
                }
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return vRespuesta;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                Metodos.Save_Msg(this, ex.Message, "CargaIngDedExcel_Modificar ");
                return ex.Message;
            }
        }
        /// <summary>
        /// Deletes a batch header and then all its detail rows with the same Empresa and ID, in one
        /// transaction, so both deletions commit or neither does.
        /// </summary>
        public string CargaIngDedExcel_Eliminar(string pConexion, int pEmpresa, int pID)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string vRespuesta = "";
                if (ValidarConexion(pConexion))
                {
                    _CargaIngDedExcel = new TCargaIngDedExcel(_Transaccion.Conexion);
                    _CargaIngDedExcel.Cols.Empresa = pEmpresa;
                    _CargaIngDedExcel.Cols.ID = pID;
                    // The header deletion runs first. If it fails, the rollback happens before any
                    // detail row is touched.
                    if (!_CargaIngDedExcel.Eliminar())
                    {
                        _Transaccion.RollBack();
                        return vRespuesta = _CargaIngDedExcel.MsgError;
                    }

                    //Elimino los registros del detalle
                    _CargaIngDedExceldetalle = new TCargaIngDedExceldetalle(_Transaccion.Conexion);
                    // The detail object, built on the transaction's connection, gets the same
                    // Empresa and ID, so EliminarMasivo targets the rows of the batch whose header
                    // was just deleted.
                    _CargaIngDedExceldetalle.Cols.Empresa = pEmpresa;
                    _CargaIngDedExceldetalle.Cols.ID = pID;
                    // A failure here also undoes the header deletion above, because both ran in
                    // the same transaction.
                    if (!_CargaIngDedExceldetalle.EliminarMasivo())
                    {
                        _Transaccion.RollBack();
                        return vRespuesta = _CargaIngDedExceldetalle.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return vRespuesta = "Conexión inválida";
                }
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return vRespuesta;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                Metodos.Save_Msg(this, ex.Message, "CargaIngDedExcel_Eliminar ");
                return ex.Message;
            }
        }
        /// <summary>
        /// Reads one detail row by the three-part key Empresa, ID and Cedula. The outcomes mirror
        /// CargaIngDedExcel_Consulta, including a blank record with an empty MsgError when ListKey
        /// finds nothing.
        /// </summary>
        public TRegCargaIngDedExceldetalle CargaIngDedExceldetalle_Consulta(string pConexion, int pEmpresa, int pID, string pCedula)
        {
            TRegCargaIngDedExceldetalle vCargaIngDedExceldetalle = new TRegCargaIngDedExceldetalle();
            try
            {
                _CargaIngDedExceldetalle = new TCargaIngDedExceldetalle(_Transaccion.Conexion);
                if (ValidarConexion(pConexion))
                {
                    _CargaIngDedExceldetalle = new TCargaIngDedExceldetalle(_Transaccion.Conexion);
                    _CargaIngDedExceldetalle.Cols.Empresa = pEmpresa;
                    _CargaIngDedExceldetalle.Cols.ID = pID;
                    _CargaIngDedExceldetalle.Cols.Cedula = pCedula;
                    // A false ListKey leaves the blank record from the top of the method as the
                    // result.
                    if (_CargaIngDedExceldetalle.ListKey()) 
                        vCargaIngDedExceldetalle = _CargaIngDedExceldetalle.Cols;
                }
                else vCargaIngDedExceldetalle = new TRegCargaIngDedExceldetalle() { MsgError = "Conexión inválida" };
                _Transaccion.Conexion.Close();
                return vCargaIngDedExceldetalle;
            }
            catch (Exception ex)
            {
                vCargaIngDedExceldetalle = new TRegCargaIngDedExceldetalle() { MsgError = ex.Message };
                Metodos.Save_Msg(this, ex.Message, "CargaIngDedExceldetalle_Consulta ");
                return vCargaIngDedExceldetalle;
            }
        }
        /// <summary>
        /// Filtered listing of detail rows, using the same one-element error-list convention as
        /// CargaIngDedExcel_Listar.
        /// </summary>
        public List<TRegCargaIngDedExceldetalle> CargaIngDedExceldetalle_Listar(string pConexion, ParamFilter pParam)
        {
            List<TRegCargaIngDedExceldetalle> vListCargaIngDedExceldetalle = new List<TRegCargaIngDedExceldetalle>();
            try
            {
                if (ValidarConexion(pConexion)) {
                    _CargaIngDedExceldetalle = new TCargaIngDedExceldetalle(_Transaccion.Conexion);
                    if (_CargaIngDedExceldetalle.Listar(pParam))
                        vListCargaIngDedExceldetalle = _CargaIngDedExceldetalle.ColsList;
                    else vListCargaIngDedExceldetalle.Add(new TRegCargaIngDedExceldetalle() { MsgError = _CargaIngDedExceldetalle.MsgError });
                }
                else vListCargaIngDedExceldetalle.Add(new TRegCargaIngDedExceldetalle() { MsgError = "Conexión inválida" });
                _Transaccion.Conexion.Close();
                return vListCargaIngDedExceldetalle;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                vListCargaIngDedExceldetalle.Add(new TRegCargaIngDedExceldetalle() { MsgError = ex.Message });
                Metodos.Save_Msg(this, ex.Message, "CargaIngDedExceldetalle_Listar ");
                return vListCargaIngDedExceldetalle;
            }
        }
        /// <summary>
        /// Inserts a detail row in a transaction. The returned text is Cols.ID, the value that
        /// groups rows under a batch in EliminarMasivo, not a value unique to this row.
        /// </summary>
        public string CargaIngDedExceldetalle_Guardar(string pConexion, TRegCargaIngDedExceldetalle pCargaIngDedExceldetalle)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string vRespuesta = "";
                if (ValidarConexion(pConexion))
                {
                    _CargaIngDedExceldetalle = new TCargaIngDedExceldetalle(_Transaccion.Conexion);
                    _CargaIngDedExceldetalle.Cols = pCargaIngDedExceldetalle;
                    if (!_CargaIngDedExceldetalle.Guardar())
                    {
                        _Transaccion.RollBack();
                        return vRespuesta = _CargaIngDedExceldetalle.MsgError;
                    }
                    // Because Consulta and Eliminar also key on Cedula, several rows saved into
                    // one batch all return the same ID text.
                    vRespuesta = _CargaIngDedExceldetalle.Cols.ID.ToString();
                }
                else
                {
                    _Transaccion.RollBack();
                    return vRespuesta = "Conexión inválida";
                }
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return vRespuesta;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                Metodos.Save_Msg(this, ex.Message, "CargaIngDedExceldetalle_Guardar ");
                return ex.Message;
            }
        }
        /// <summary>
        /// Updates a detail row from the full record in one transaction. An empty string means
        /// success.
        /// </summary>
        public string CargaIngDedExceldetalle_Modificar(string pConexion, TRegCargaIngDedExceldetalle pCargaIngDedExceldetalle)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string vRespuesta = "";
                if (ValidarConexion(pConexion))
                {
                    _CargaIngDedExceldetalle = new TCargaIngDedExceldetalle(_Transaccion.Conexion);
                    _CargaIngDedExceldetalle.Cols = pCargaIngDedExceldetalle;
                    if (!_CargaIngDedExceldetalle.Modificar())
                    {
                        _Transaccion.RollBack();
                        return vRespuesta = _CargaIngDedExceldetalle.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return vRespuesta = "Conexión inválida";
                }
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return vRespuesta;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                Metodos.Save_Msg(this, ex.Message, "CargaIngDedExceldetalle_Modificar ");
                return ex.Message;
            }
        }
        /// <summary>
        /// Deletes a single detail row identified by Empresa, ID and Cedula. EliminarMasivo leaves
        /// Cedula unset and removes every row of the batch.
        /// </summary>
        public string CargaIngDedExceldetalle_Eliminar(string pConexion, int pEmpresa, int pID, string pCedula)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string vRespuesta = "";
                if (ValidarConexion(pConexion))
                {
                    _CargaIngDedExceldetalle = new TCargaIngDedExceldetalle(_Transaccion.Conexion);
                    _CargaIngDedExceldetalle.Cols.Empresa = pEmpresa;
                    _CargaIngDedExceldetalle.Cols.ID = pID;
                    _CargaIngDedExceldetalle.Cols.Cedula = pCedula;
                    if (!_CargaIngDedExceldetalle.Eliminar())
                    {
                        _Transaccion.RollBack();
                        return vRespuesta = _CargaIngDedExceldetalle.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return vRespuesta = "Conexión inválida";
                }
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return vRespuesta;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                Metodos.Save_Msg(this, ex.Message, "CargaIngDedExceldetalle_Eliminar ");
                return ex.Message;
            }
        }
        /// <summary>
        /// Removes all detail rows of batch pID and leaves the header in place, unlike
        /// CargaIngDedExcel_Eliminar, which removes both.
        /// </summary>
        public string CargaIngDedExceldetalle_EliminarMasivo(string pConexion, int pEmpresa, int pID)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string vRespuesta = "";
                if (ValidarConexion(pConexion))
                {
                    _CargaIngDedExceldetalle = new TCargaIngDedExceldetalle(_Transaccion.Conexion);
                    _CargaIngDedExceldetalle.Cols.Empresa = pEmpresa;
                    _CargaIngDedExceldetalle.Cols.ID = pID;
                    // Only Empresa and ID are set, so every row sharing that pair is targeted,
                    // whatever its Cedula.
                    if (!_CargaIngDedExceldetalle.EliminarMasivo())
                    {
                        _Transaccion.RollBack();
                        return vRespuesta = _CargaIngDedExceldetalle.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return vRespuesta = "Conexión inválida";
                }
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return vRespuesta;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                Metodos.Save_Msg(this, ex.Message, "CargaIngDedExceldetalle_EliminarMasivo ");
                return ex.Message;
            }
        }

        /// <summary>
        /// Lists generated check rows through TPLChequesGen.Listar, using the same one-element
        /// error-list convention as the other Listar methods.
        /// </summary>
        public List<TRegPLChequesGen> ChequesPlanilla_Listar(string pConexion, ParamFilter pParam)
        {
            List<TRegPLChequesGen> vListChequesPlanilla = new List<TRegPLChequesGen>();
            try
            {
                if (ValidarConexion(pConexion))
                {
                    _PLChequesGen = new TPLChequesGen(_Transaccion.Conexion);
                    if (_PLChequesGen.Listar(pParam))
                        vListChequesPlanilla = _PLChequesGen.ColsList;
                    else vListChequesPlanilla.Add(new TRegPLChequesGen() { MsgError = _PLChequesGen.MsgError });
                }
                else vListChequesPlanilla.Add(new TRegPLChequesGen() { MsgError = "Conexión inválida" });
                _Transaccion.Conexion.Close();
                return vListChequesPlanilla;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                vListChequesPlanilla.Add(new TRegPLChequesGen() { MsgError = ex.Message });
                Metodos.Save_Msg(this, ex.Message, "ChequesPlanilla_Listar ");
                return vListChequesPlanilla;
            }
        }

        /// <summary>
        /// Looks up one office account row by a seven-part key: Empresa, Area, Depto, Seccion,
        /// Oficina, Ingreso and Tipo. A key with no match yields a blank record with an empty
        /// MsgError.
        /// </summary>
        public TRegCtasOficinas CtasOficinas_Consulta(string pConexion, int pEmpresa, int pArea, int pDepto, int pSeccion, int pOficina, int pIngreso, string pTipo)
        {
            TRegCtasOficinas vCtasOficinas = new TRegCtasOficinas();
            try
            {
                _CtasOficinas = new TCtasOficinas(_Transaccion.Conexion);
                if (ValidarConexion(pConexion))
                {
                    _CtasOficinas = new TCtasOficinas(_Transaccion.Conexion);
                    _CtasOficinas.Cols.Empresa = pEmpresa;
                    _CtasOficinas.Cols.Area = pArea;
                    _CtasOficinas.Cols.Depto = pDepto;
                    _CtasOficinas.Cols.Seccion = pSeccion;
                    _CtasOficinas.Cols.Oficina = pOficina;
                    _CtasOficinas.Cols.Ingreso = pIngreso;
                    _CtasOficinas.Cols.Tipo = pTipo;
                    // All seven key fields are set before ListKey, so a lookup that omitted any of
                    // them would search with that field's default value.
                    if (_CtasOficinas.ListKey()) 
                        vCtasOficinas = _CtasOficinas.Cols;
                }
                else vCtasOficinas = new TRegCtasOficinas() { MsgError = "Conexión inválida" };
                _Transaccion.Conexion.Close();
                return vCtasOficinas;
            }
            catch (Exception ex)
            {
                vCtasOficinas = new TRegCtasOficinas() { MsgError = ex.Message };
                Metodos.Save_Msg(this, ex.Message, "CtasOficinas_Consulta ");
                return vCtasOficinas;
            }
        }
        /// <summary>
        /// Generic filtered listing of office account rows, with failures reported as a one-element
        /// list carrying MsgError.
        /// </summary>
        public List<TRegCtasOficinas> CtasOficinas_Listar(string pConexion, ParamFilter pParam)
        {
            List<TRegCtasOficinas> vListCtasOficinas = new List<TRegCtasOficinas>();
            try
            {
                if (ValidarConexion(pConexion)) {
                    _CtasOficinas = new TCtasOficinas(_Transaccion.Conexion);
                    if (_CtasOficinas.Listar(pParam))
                        vListCtasOficinas = _CtasOficinas.ColsList;
                    else vListCtasOficinas.Add(new TRegCtasOficinas() { MsgError = _CtasOficinas.MsgError });
                }
                else vListCtasOficinas.Add(new TRegCtasOficinas() { MsgError = "Conexión inválida" });
                _Transaccion.Conexion.Close();
                return vListCtasOficinas;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                vListCtasOficinas.Add(new TRegCtasOficinas() { MsgError = ex.Message });
                Metodos.Save_Msg(this, ex.Message, "CtasOficinas_Listar ");
                return vListCtasOficinas;
            }
        }

        /// <summary>
        /// Lists account rows for one office through Listar_CtasOficinasContables. It sets every
        /// key field used by CtasOficinas_Consulta except Ingreso.
        /// </summary>
        public List<TRegCtasOficinas> CtasOficinasContables_Listar(string pConexion, int pEmpresa, int pArea, int pDepto, int pSeccion, int pOficina, string pTipo)
        {
            List<TRegCtasOficinas> vListCtasOficinas = new List<TRegCtasOficinas>();
            try
            {
                if (ValidarConexion(pConexion)) {
                    _CtasOficinas = new TCtasOficinas(_Transaccion.Conexion);
                    _CtasOficinas.Cols.Empresa= pEmpresa;
                    _CtasOficinas.Cols.Area = pArea;
                    _CtasOficinas.Cols.Depto = pDepto;
                    _CtasOficinas.Cols.Seccion = pSeccion;
                    _CtasOficinas.Cols.Oficina = pOficina;
                    _CtasOficinas.Cols.Tipo = pTipo;
                    // A false result becomes a one-element list holding the table object's
                    // MsgError.
                    if (_CtasOficinas.Listar_CtasOficinasContables())
                        vListCtasOficinas = _CtasOficinas.ColsList;
                    else vListCtasOficinas.Add(new TRegCtasOficinas() { MsgError = _CtasOficinas.MsgError });
                }
                else vListCtasOficinas.Add(new TRegCtasOficinas() { MsgError = "Conexión inválida" });
                _Transaccion.Conexion.Close();
                return vListCtasOficinas;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                vListCtasOficinas.Add(new TRegCtasOficinas() { MsgError = ex.Message });
                // Logged under the CtasOficinas_Listar tag shared with the generic listing above,
                // so the two cannot be told apart by tag.
                Metodos.Save_Msg(this, ex.Message, "CtasOficinas_Listar ");
                return vListCtasOficinas;
            }
        }

        /// <summary>
        /// Inserts an office account row in a transaction. The success text is Cols.Ingreso read
        /// after Guardar, not an id, e.g. "7" for a row saved with Ingreso 7.
        /// </summary>
        public string CtasOficinas_Guardar(string pConexion, TRegCtasOficinas pCtasOficinas)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string vRespuesta = "";
                if (ValidarConexion(pConexion))
                {
                    _CtasOficinas = new TCtasOficinas(_Transaccion.Conexion);
                    _CtasOficinas.Cols = pCtasOficinas;
                    if (!_CtasOficinas.Guardar())
                    {
                        _Transaccion.RollBack();
                        return vRespuesta = _CtasOficinas.MsgError;
                    }
                    vRespuesta = _CtasOficinas.Cols.Ingreso.ToString();
                }
                else
                {
                    _Transaccion.RollBack();
                    return vRespuesta = "Conexión inválida";
                }
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return vRespuesta;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                Metodos.Save_Msg(this, ex.Message, "CtasOficinas_Guardar ");
                return ex.Message;
            }
        }

    }
}
