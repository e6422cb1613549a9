/*
 * Reads and writes rows of the Seg_Menu_Opciones_x_Usuario_Temporal table through the query
 * builders of the data-access layer, on the connection held by the inherited transaction object.
 * Callers fill the Cols record first: its fields become column values for Guardar and Modificar,
 * and equality filters for Eliminar, ListKey and Listar. The read methods place the result table
 * in the inherited _Data set and map rows through Record_Col, either into Cols (ListKey) or into
 * ColsList (Listar and Lista). Lista ignores Cols and instead joins the module, menu, option and
 * user tables to add their names. Each public method other than the constructor catches
 * exceptions, logs them through Metodos.Save_Msg and leaves the text in MsgError, reporting
 * failure as false or, for Next_Identity, -1.
 */
using System;
using System.Collections.Generic;
using System.Data;
using WELVAVEX.AccesoDatos;
using WELVAVEX.AccesoTablas;
using WELVAVEX.Mensajes;
using Welvavex.Parametros;
using TRegSegMenuOpcionesxUsuarioTemporal = WELVAVEX.AccesoTablas.TRegSegMenuOpcionesXUsuarioTemporal;

namespace WELVAVEX.Seguridad
{
    /// <summary>
    /// Table manager for a single table. The members _Transaccion, _Data, _Eof, MsgError and Clear
    /// are used here but declared in the base TManagerTable, so their lifetime and reset rules come
    /// from there.
    /// </summary>
    public class TSegMenuOpcionesxUsuarioTemporal : TManagerTable
    {
        #region Campos

        /// <summary>
        /// Current record. Every method except Lista and Next_Identity reads it as input. ListKey
        /// overwrites it, and so does each Record_Col call, so after any successful read it no
        /// longer holds the values the caller set.
        /// </summary>
        public TRegSegMenuOpcionesxUsuarioTemporal Cols { get; set; }
        /// <summary>
        /// Result of Listar and Lista, with one record per returned row. It is rebuilt only on a
        /// successful load with rows. A failed query or an empty result leaves the previous
        /// contents in place.
        /// </summary>
        public List<TRegSegMenuOpcionesxUsuarioTemporal> ColsList { get; set; }

        #endregion

        #region Constructor
        /// <summary>
        /// Both holders are created here so the methods can read Cols fields without null checks. A
        /// caller that never sets a field gets the record type's defaults in filters and values.
        /// </summary>
        public TSegMenuOpcionesxUsuarioTemporal(Acceso_Generico pConexion) : base(pConexion)
        {
            Cols = new TRegSegMenuOpcionesxUsuarioTemporal();
            ColsList = new List<TRegSegMenuOpcionesxUsuarioTemporal>();
            MsgError = "";
        }
        #endregion

        #region Metodos
        /// <summary>
        /// Updates the rows matched by Consecutivo, Menu_Id, Opcion_Id, Usuario_Id and
        /// Opcion_Documento_Llave, and writes every other stored column from Cols. Returns true
        /// when the builder reports success.
        /// </summary>
        public bool Modificar()
        {
            try
            {
                bool vResultado = true;
                TUpdate vUpdate = new TUpdate(_Transaccion.Conexion);
                vUpdate.Table = "Seg_Menu_Opciones_x_Usuario_Temporal";
                vUpdate.SetValue("Modulo_Id", new TValue(Cols.Modulo_Id));
                vUpdate.SetValue("Opcion_Fec_Solicita", new TValue(Cols.Opcion_Fec_Solicita));
                vUpdate.SetValue("Usuario_Autoriza", new TValue(Cols.Usuario_Autoriza));
                vUpdate.SetValue("Opcion_Fec_Autoriza", new TValue(Cols.Opcion_Fec_Autoriza));
                vUpdate.SetValue("Opcion_Estado", new TValue(Cols.Opcion_Estado));
                vUpdate.SetValue("Opcion_Fec_Actualiza", new TValue(Cols.Opcion_Fec_Actualiza));
                vUpdate.SetValue("Opcion_Documento_Referencia", new TValue(Cols.Opcion_Documento_Referencia));
                vUpdate.SetValue("Opcion_Documento_Validar", new TValue(Cols.Opcion_Documento_Validar));
                vUpdate.SetValue("Opcion_Comentario", new TValue(Cols.Opcion_Comentario));
                // Modulo_Id is written in the SET list above rather than filtered here. An update
                // can therefore change a row's module while its other key columns stay fixed.
                vUpdate.Where(new TField("Consecutivo"), OperadoresFiltros.Igual, new TValue(Cols.Consecutivo));
                vUpdate.Where(new TField("Menu_Id"), OperadoresFiltros.Igual, new TValue(Cols.Menu_Id));
                vUpdate.Where(new TField("Opcion_Id"), OperadoresFiltros.Igual, new TValue(Cols.Opcion_Id));
                vUpdate.Where(new TField("Usuario_Id"), OperadoresFiltros.Igual, new TValue(Cols.Usuario_Id));
                vUpdate.Where(new TField("Opcion_Documento_Llave"), OperadoresFiltros.Igual, new TValue(Cols.Opcion_Documento_Llave));
                // On failure, the builder's own message is logged under the method name and copied
                // to MsgError. The method then returns false instead of throwing.
                if (!vUpdate.Execute())
                {
                    Metodos.Save_Msg(this, vUpdate.MSG_Error, "Modificar");
                    MsgError = vUpdate.MSG_Error;
                    vResultado = false;
                }
                return vResultado;
            }
            catch (System.Exception ex)
            {
                Metodos.Save_Msg(this, ex.Message, "Modificar");
                MsgError = ex.Message;
                return false;
            }
        }

        /// <summary>
        /// Deletes by matching every stored column except Consecutivo and Opcion_Comentario. Cols
        /// must therefore hold the exact current values of the row to remove, and loading it with
        /// ListKey first is one way to get them.
        /// </summary>
        public bool Eliminar()
        {
            try
            {
                bool vResultado = true;
                TDelete vDel = new TDelete(_Transaccion.Conexion);
                vDel.Table = "Seg_Menu_Opciones_x_Usuario_Temporal";
                vDel.Where(new TField("Modulo_Id"), OperadoresFiltros.Igual, new TValue(Cols.Modulo_Id));
                vDel.Where(new TField("Menu_Id"), OperadoresFiltros.Igual, new TValue(Cols.Menu_Id));
                vDel.Where(new TField("Opcion_Id"), OperadoresFiltros.Igual, new TValue(Cols.Opcion_Id));
                vDel.Where(new TField("Usuario_Id"), OperadoresFiltros.Igual, new TValue(Cols.Usuario_Id));
                // Each date is filtered with Igual, so Cols must carry the full stored value, time
                // part included. Otherwise nothing matches.
                vDel.Where(new TField("Opcion_Fec_Solicita"), OperadoresFiltros.Igual, new TValue(Cols.Opcion_Fec_Solicita));
                vDel.Where(new TField("Usuario_Autoriza"), OperadoresFiltros.Igual, new TValue(Cols.Usuario_Autoriza));
                vDel.Where(new TField("Opcion_Fec_Autoriza"), OperadoresFiltros.Igual, new TValue(Cols.Opcion_Fec_Autoriza));
                vDel.Where(new TField("Opcion_Estado"), OperadoresFiltros.Igual, new TValue(Cols.Opcion_Estado));
                vDel.Where(new TField("Opcion_Fec_Actualiza"), OperadoresFiltros.Igual, new TValue(Cols.Opcion_Fec_Actualiza));
                vDel.Where(new TField("Opcion_Documento_Llave"), OperadoresFiltros.Igual, new TValue(Cols.Opcion_Documento_Llave));
                vDel.Where(new TField("Opcion_Documento_Referencia"), OperadoresFiltros.Igual, new TValue(Cols.Opcion_Documento_Referencia));
                vDel.Where(new TField("Opcion_Documento_Validar"), OperadoresFiltros.Igual, new TValue(Cols.Opcion_Documento_Validar));
                if (!vDel.Execute())
                {
                    Metodos.Save_Msg(this, vDel.MSG_Error, "Eliminar");
                    MsgError = vDel.MSG_Error;
                    vResultado = false;
                }
                return vResultado;
            }
            catch (System.Exception ex)
            {
                Metodos.Save_Msg(this, ex.Message, "Eliminar");
                MsgError = ex.Message;
                return false;
            }
        }
        /// <summary>
        /// Loads a single row into Cols, using the same twelve filters as Listar. When several rows
        /// match, only the first row returned is kept, and with no ORDER BY the database decides
        /// which row that is.
        /// </summary>
        public bool ListKey()
        {
            try
            {
                TQuery sel = new TQuery(_Transaccion.Conexion);
                sel.Selected(new TField("A", "Consecutivo"));
                sel.Selected(new TField("A", "Modulo_Id"));
                sel.Selected(new TField("A", "Menu_Id"));
                sel.Selected(new TField("A", "Opcion_Id"));
                sel.Selected(new TField("A", "Usuario_Id"));
                sel.Selected(new TField("A", "Opcion_Fec_Solicita"));
                sel.Selected(new TField("A", "Usuario_Autoriza"));
                sel.Selected(new TField("A", "Opcion_Fec_Autoriza"));
                sel.Selected(new TField("A", "Opcion_Estado"));
                sel.Selected(new TField("A", "Opcion_Fec_Actualiza"));
                sel.Selected(new TField("A", "Opcion_Documento_Llave"));
                sel.Selected(new TField("A", "Opcion_Documento_Referencia"));
                sel.Selected(new TField("A", "Opcion_Documento_Validar"));
                sel.Selected(new TField("A", "Opcion_Comentario"));
                // Literal values are selected under the four name columns so the result holds
                // every column that Record_Col reads. Real names come only from the joins in
                // Lista.
                sel.Selected(new TValue("", "Modulo_Nombre"));
                sel.Selected(new TValue("", "Menu_Nombre"));
                sel.Selected(new TValue("", "Opcion_Nombre"));
                sel.Selected(new TValue("", "Usuario_Nombre"));
                sel.From(new TFrom("Seg_Menu_Opciones_x_Usuario_Temporal", "A", true));
                sel.Where(new TField("A", "Modulo_Id"), OperadoresFiltros.Igual, new TValue(Cols.Modulo_Id));
                sel.Where(new TField("A", "Menu_Id"), OperadoresFiltros.Igual, new TValue(Cols.Menu_Id));
                sel.Where(new TField("A", "Opcion_Id"), OperadoresFiltros.Igual, new TValue(Cols.Opcion_Id));
                sel.Where(new TField("A", "Usuario_Id"), OperadoresFiltros.Igual, new TValue(Cols.Usuario_Id));
                sel.Where(new TField("A", "Opcion_Fec_Solicita"), OperadoresFiltros.Igual, new TValue(Cols.Opcion_Fec_Solicita));
                sel.Where(new TField("A", "Usuario_Autoriza"), OperadoresFiltros.Igual, new TValue(Cols.Usuario_Autoriza));
                sel.Where(new TField("A", "Opcion_Fec_Autoriza"), OperadoresFiltros.Igual, new TValue(Cols.Opcion_Fec_Autoriza));
                sel.Where(new TField("A", "Opcion_Estado"), OperadoresFiltros.Igual, new TValue(Cols.Opcion_Estado));
                sel.Where(new TField("A", "Opcion_Fec_Actualiza"), OperadoresFiltros.Igual, new TValue(Cols.Opcion_Fec_Actualiza));
                sel.Where(new TField("A", "Opcion_Documento_Llave"), OperadoresFiltros.Igual, new TValue(Cols.Opcion_Documento_Llave));
                sel.Where(new TField("A", "Opcion_Documento_Referencia"), OperadoresFiltros.Igual, new TValue(Cols.Opcion_Documento_Referencia));
                sel.Where(new TField("A", "Opcion_Documento_Validar"), OperadoresFiltros.Igual, new TValue(Cols.Opcion_Documento_Validar));
                // Open reports whether the query ran at all. RowCount then separates an empty
                // result from a hit, and each case gets its own message handling.
                if (sel.Open())
                {
                    if (sel.RowCount > 0)
                    {
                        _Eof = false;
                        // Clear runs before the new table is added, because Record_Load reads
                        // Tables[0]. This relies on no earlier table being left ahead of the new
                        // one.
                        Clear();
                        _Data.Tables.Add(sel.Data);
                        Record_Load();
                        return true;
                    }
                    else
                    {
                        // A miss is logged with a fixed text, while MsgError receives the query's
                        // own message.
                        Metodos.Save_Msg(this, "No se encontró el registro", "ListKey");
                        MsgError = sel.MSG_Error;
                        return false;
                    }
                }
                else
                {
                    Metodos.Save_Msg(this, sel.MSG_Error, "ListKey");
                    MsgError = sel.MSG_Error;
                    return false;
                }
            }
            catch (System.Exception ex)
            {
                Metodos.Save_Msg(this, ex.Message, "ListKey");
                MsgError = ex.Message;
                return false;
            }
        }
        /// <summary>
        /// Inserts one row with every stored column taken from Cols, Consecutivo included. That
        /// value is not generated here, so the caller sets it beforehand. The four name fields are
        /// not written.
        /// </summary>
        public bool Guardar()
        {
            try
            {
                bool vResultado = true;
                TInsert vInsert = new TInsert(_Transaccion.Conexion);
                vInsert.Table = "Seg_Menu_Opciones_x_Usuario_Temporal";
                vInsert.Into("Consecutivo", new TValue(Cols.Consecutivo));
                vInsert.Into("Modulo_Id", new TValue(Cols.Modulo_Id));
                vInsert.Into("Menu_Id", new TValue(Cols.Menu_Id));
                vInsert.Into("Opcion_Id", new TValue(Cols.Opcion_Id));
                vInsert.Into("Usuario_Id", new TValue(Cols.Usuario_Id));
                vInsert.Into("Opcion_Fec_Solicita", new TValue(Cols.Opcion_Fec_Solicita));
                vInsert.Into("Usuario_Autoriza", new TValue(Cols.Usuario_Autoriza));
                vInsert.Into("Opcion_Fec_Autoriza", new TValue(Cols.Opcion_Fec_Autoriza));
                vInsert.Into("Opcion_Estado", new TValue(Cols.Opcion_Estado));
                vInsert.Into("Opcion_Fec_Actualiza", new TValue(Cols.Opcion_Fec_Actualiza));
                vInsert.Into("Opcion_Documento_Llave", new TValue(Cols.Opcion_Documento_Llave));
                vInsert.Into("Opcion_Documento_Referencia", new TValue(Cols.Opcion_Documento_Referencia));
                vInsert.Into("Opcion_Documento_Validar", new TValue(Cols.Opcion_Documento_Validar));
                vInsert.Into("Opcion_Comentario", new TValue(Cols.Opcion_Comentario));
                if (!vInsert.Execute())
                {
                    Metodos.Save_Msg(this, vInsert.MSG_Error, "Guardar");
                    MsgError = vInsert.MSG_Error;
                    vResultado = false;
                }
                return vResultado;
            }
            catch (System.Exception ex)
            {
                Metodos.Save_Msg(this, ex.Message, "Guardar");
                MsgError = ex.Message;
                return false;
            }
        }
        /// <summary>
        /// Runs the same query as ListKey, but every matching row goes to ColsList through
        /// Record_Load_List, not just the first one into Cols.
        /// </summary>
        public bool Listar()
        {
            try
            {
                TQuery sel = new TQuery(_Transaccion.Conexion);
                sel.Selected(new TField("A", "Consecutivo"));
                sel.Selected(new TField("A", "Modulo_Id"));
                sel.Selected(new TField("A", "Menu_Id"));
                sel.Selected(new TField("A", "Opcion_Id"));
                sel.Selected(new TField("A", "Usuario_Id"));
                sel.Selected(new TField("A", "Opcion_Fec_Solicita"));
                sel.Selected(new TField("A", "Usuario_Autoriza"));
                sel.Selected(new TField("A", "Opcion_Fec_Autoriza"));
                sel.Selected(new TField("A", "Opcion_Estado"));
                sel.Selected(new TField("A", "Opcion_Fec_Actualiza"));
                sel.Selected(new TField("A", "Opcion_Documento_Llave"));
                sel.Selected(new TField("A", "Opcion_Documento_Referencia"));
                sel.Selected(new TField("A", "Opcion_Documento_Validar"));
                sel.Selected(new TField("A", "Opcion_Comentario"));
                sel.Selected(new TValue("", "Modulo_Nombre"));
                sel.Selected(new TValue("", "Menu_Nombre"));
                sel.Selected(new TValue("", "Opcion_Nombre"));
                sel.Selected(new TValue("", "Usuario_Nombre"));
                sel.From(new TFrom("Seg_Menu_Opciones_x_Usuario_Temporal", "A", true));
                sel.Where(new TField("A", "Modulo_Id"), OperadoresFiltros.Igual, new TValue(Cols.Modulo_Id));
                sel.Where(new TField("A", "Menu_Id"), OperadoresFiltros.Igual, new TValue(Cols.Menu_Id));
                sel.Where(new TField("A", "Opcion_Id"), OperadoresFiltros.Igual, new TValue(Cols.Opcion_Id));
                sel.Where(new TField("A", "Usuario_Id"), OperadoresFiltros.Igual, new TValue(Cols.Usuario_Id));
                sel.Where(new TField("A", "Opcion_Fec_Solicita"), OperadoresFiltros.Igual, new TValue(Cols.Opcion_Fec_Solicita));
                sel.Where(new TField("A", "Usuario_Autoriza"), OperadoresFiltros.Igual, new TValue(Cols.Usuario_Autoriza));
                sel.Where(new TField("A", "Opcion_Fec_Autoriza"), OperadoresFiltros.Igual, new TValue(Cols.Opcion_Fec_Autoriza));
                sel.Where(new TField("A", "Opcion_Estado"), OperadoresFiltros.Igual, new TValue(Cols.Opcion_Estado));
                sel.Where(new TField("A", "Opcion_Fec_Actualiza"), OperadoresFiltros.Igual, new TValue(Cols.Opcion_Fec_Actualiza));
                sel.Where(new TField("A", "Opcion_Documento_Llave"), OperadoresFiltros.Igual, new TValue(Cols.Opcion_Documento_Llave));
                sel.Where(new TField("A", "Opcion_Documento_Referencia"), OperadoresFiltros.Igual, new TValue(Cols.Opcion_Documento_Referencia));
                sel.Where(new TField("A", "Opcion_Documento_Validar"), OperadoresFiltros.Igual, new TValue(Cols.Opcion_Documento_Validar));
                if (sel.Open())
                {
                    if (sel.RowCount > 0)
                    {
                        _Eof = false;
                        Clear();
                        _Data.Tables.Add(sel.Data);
                        // Record_Load_List also leaves Cols pointing at the last mapped row,
                        // because Record_Col assigns Cols.
                        Record_Load_List();
                        return true;
                    }
                    else
                    {
                        // An empty result is only reported in MsgError and is not logged, unlike a
                        // failed query.
                        MsgError = "No hay datos por mostrar";
                        return false;
                    }
                }
                else
                {
                    Metodos.Save_Msg(this, sel.MSG_Error, "Listar");
                    MsgError = sel.MSG_Error;
                    return false;
                }
            }
            catch (System.Exception ex)
            {
                Metodos.Save_Msg(this, ex.Message, "Listar");
                MsgError = ex.Message;
                return false;
            }
        }
        /// <summary>
        /// Lists rows whose Opcion_Estado is "PE" for all users and modules, regardless of what
        /// Cols holds. Each row comes with the module, menu, option and user names from the joined
        /// tables.
        /// </summary>
        public bool Lista()
        {
            try
            {
                // These are inner joins, so a row whose module, menu, option or user has no match
                // is dropped. ColsList can therefore have fewer entries than the table has in that
                // state.
                TJoin vJoinModulo = new TJoin(TTipoJoin.Inner, "[Seg_Modulo]", "B");
                vJoinModulo.Where(new TField("B", "Modulo_Id"), OperadoresFiltros.Igual, new TField("A", "Modulo_Id"));

                // The menu join matches on module and menu, and the option join on module, menu
                // and option. Menu and option ids are thus looked up only within their parent
                // module or menu.
                TJoin vJoinMenus = new TJoin(TTipoJoin.Inner, "[Seg_Menu]", "C");
                vJoinMenus.Where(new TField("C", "Modulo_Id"), OperadoresFiltros.Igual, new TField("A", "Modulo_Id"));
                vJoinMenus.Where(new TField("C", "Menu_Id"), OperadoresFiltros.Igual, new TField("A", "Menu_Id"));

                TJoin vJoinMenuOpciones = new TJoin(TTipoJoin.Inner, "[Seg_Menu_Opciones]", "D");
                vJoinMenuOpciones.Where(new TField("D", "Modulo_Id"), OperadoresFiltros.Igual, new TField("A", "Modulo_Id"));
                vJoinMenuOpciones.Where(new TField("D", "Menu_Id"), OperadoresFiltros.Igual, new TField("A", "Menu_Id"));
                vJoinMenuOpciones.Where(new TField("D", "Opcion_Id"), OperadoresFiltros.Igual, new TField("A", "Opcion_Id"));

                TJoin vJoinUsuarios = new TJoin(TTipoJoin.Inner, "[Seg_Usuario]", "E");
                vJoinUsuarios.Where(new TField("E", "Usuario_Id"), OperadoresFiltros.Igual, new TField("A", "Usuario_Id"));

                TQuery sel = new TQuery(_Transaccion.Conexion);
                sel.Selected(new TField("A", "Consecutivo"));
                sel.Selected(new TField("A", "Modulo_Id"));
                sel.Selected(new TField("A", "Menu_Id"));
                sel.Selected(new TField("A", "Opcion_Id"));
                sel.Selected(new TField("A", "Usuario_Id"));
                sel.Selected(new TField("A", "Opcion_Fec_Solicita"));
                sel.Selected(new TField("A", "Usuario_Autoriza"));
                sel.Selected(new TField("A", "Opcion_Fec_Autoriza"));
                sel.Selected(new TField("A", "Opcion_Estado"));
                sel.Selected(new TField("A", "Opcion_Fec_Actualiza"));
                sel.Selected(new TField("A", "Opcion_Documento_Llave"));
                sel.Selected(new TField("A", "Opcion_Documento_Referencia"));
                sel.Selected(new TField("A", "Opcion_Documento_Validar"));
                sel.Selected(new TField("A", "Opcion_Comentario"));
                sel.Selected(new TField("B", "Modulo_Nombre", "Modulo_Nombre"));
                sel.Selected(new TField("C", "Menu_Nombre", "Menu_Nombre"));
                sel.Selected(new TField("D", "Opcion_Nombre", "Opcion_Nombre"));
                sel.Selected(new TField("E", "Usuario_Nombre", "Usuario_Nombre"));
                sel.From(new TFrom("Seg_Menu_Opciones_x_Usuario_Temporal", "A", true));
                sel.From(vJoinModulo);
                sel.From(vJoinMenus);
                sel.From(vJoinMenuOpciones);
                sel.From(vJoinUsuarios);
                sel.Where(new TField("A", "Opcion_Estado"), OperadoresFiltros.Igual, new TValue("PE"));
                // Example: rows with Consecutivo 3, 7 and 5 come back as 7, 5, 3. Record_Load_List
                // keeps that order in ColsList.
                sel.OrdenBy(new TField("A", "Consecutivo"), TipoOrden.Descendente);

                if (sel.Open())
                {
                    if (sel.RowCount > 0)
                    {
                        _Eof = false;
                        Clear();
                        _Data.Tables.Add(sel.Data);
                        Record_Load_List();
                        return true;
                    }
                    else
                    {
                        MsgError = "No hay datos por mostrar";
                        return false;
                    }
                }
                else
                {
                    Metodos.Save_Msg(this, sel.MSG_Error, "Lista");
                    MsgError = sel.MSG_Error;
                    return false;
                }
            }
            catch (System.Exception ex)
            {
                Metodos.Save_Msg(this, ex.Message, "Lista");
                MsgError = ex.Message;
                return false;
            }
        }
        /// <summary>
        /// Empties ColsList, then adds one record per row, so a list method called twice on the
        /// same instance holds only the second result.
        /// </summary>
        private void Record_Load_List()
        {
            ColsList.Clear();
            foreach (DataRow item in _Data.Tables[0].Rows)
            {
                TRegSegMenuOpcionesxUsuarioTemporal CampoLista = new TRegSegMenuOpcionesxUsuarioTemporal();
                // The record created on the line above is replaced by the one Record_Col returns.
                // That object is also assigned to Cols, so after the loop Cols and the last
                // ColsList entry are the same instance.
                CampoLista = Record_Col(item);
                ColsList.Add(CampoLista);
            }
        }
        /// <summary>
        /// Maps only the first row of Tables[0] into Cols. ListKey checks RowCount before calling,
        /// since Rows[0] on an empty table throws.
        /// </summary>
        private void Record_Load()
        {
            Cols = new TRegSegMenuOpcionesxUsuarioTemporal();
            Cols = Record_Col(_Data.Tables[0].Rows[0]);
        }
        /// <summary>
        /// Builds a record from one row, stores it in Cols and returns it. Field&lt;T&gt; needs
        /// exact types: Consecutivo must be a 32-bit integer, and the ids and Usuario_Autoriza
        /// 16-bit integers. A database null in any of those or in a date column throws, which the
        /// caller's catch turns into false. String columns come back as null for database nulls.
        /// </summary>
        private TRegSegMenuOpcionesxUsuarioTemporal Record_Col(DataRow pItem)
        {
            Cols = new TRegSegMenuOpcionesxUsuarioTemporal();
            Cols.Consecutivo = pItem.Field<int>("Consecutivo");
            Cols.Modulo_Id = pItem.Field<short>("Modulo_Id");
            Cols.Menu_Id = pItem.Field<short>("Menu_Id");
            Cols.Opcion_Id = pItem.Field<short>("Opcion_Id");
            Cols.Usuario_Id = pItem.Field<short>("Usuario_Id");
            Cols.Opcion_Fec_Solicita = pItem.Field<DateTime>("Opcion_Fec_Solicita");
            Cols.Usuario_Autoriza = pItem.Field<short>("Usuario_Autoriza");
            Cols.Opcion_Fec_Autoriza = pItem.Field<DateTime>("Opcion_Fec_Autoriza");
            Cols.Opcion_Estado = pItem.Field<string>("Opcion_Estado");
            Cols.Opcion_Fec_Actualiza = pItem.Field<DateTime>("Opcion_Fec_Actualiza");
            Cols.Opcion_Documento_Llave = pItem.Field<string>("Opcion_Documento_Llave");
            Cols.Opcion_Documento_Referencia = pItem.Field<string>("Opcion_Documento_Referencia");
            Cols.Opcion_Documento_Validar = pItem.Field<string>("Opcion_Documento_Validar");
            Cols.Opcion_Comentario = pItem.Field<string>("Opcion_Comentario");
            // The four name columns are present in every query of this class, either as selected
            // literals or as joined names, so these reads find their columns in all three read
            // paths.
            Cols.Modulo_Nombre = pItem.Field<string>("Modulo_Nombre");
            Cols.Menu_Nombre = pItem.Field<string>("Menu_Nombre");
            Cols.Opcion_Nombre = pItem.Field<string>("Opcion_Nombre");
            Cols.Usuario_Nombre = pItem.Field<string>("Usuario_Nombre");
            return Cols;
        }

        /// <summary>
        /// Retorna el consecutivo siguiente que se puede usar para futuros registros
        /// Se espera que el código llame dicho métodoantes de usar el Guardar()
        /// </summary> 
        public int Next_Identity()
        {
            try
            {
                // -1 is the failure value on both the execution-error path and the exception path,
                // so callers can test for it before passing the value to Guardar.
                int vResultado = -1;
                TStoreProcedure vSp = new TStoreProcedure(_Transaccion.Conexion);
                vSp.ResultData = true;
                // PL_Consecutivo is called with no parameters, so the returned value does not
                // depend on anything in Cols.
                vSp.SpName = "PL_Consecutivo";
                if (vSp.Execute())
                {
                    // The result table is renamed and kept in _Data next to any previously loaded
                    // data, without clearing first. An earlier Consecutivo table is replaced.
                    vSp.Data.TableName = "Consecutivo";
                    if (_Data.Tables.Contains("Consecutivo"))
                        _Data.Tables.Remove("Consecutivo");
                    _Data.Tables.Add(vSp.Data);
                    // The next value is the first column of the first row. For example, a
                    // procedure result of 58 is returned as 58. An empty result throws on Rows[0]
                    // and ends in the catch, which returns -1.
                    vResultado = vSp.Data.Rows[0].Field<int>(0);
                }
                else
                {
                    // This path sets MsgError but does not call Save_Msg, unlike the catch below.
                    // A failed procedure call is therefore not logged.
                    MsgError = vSp.MSG_Error;
                    vResultado = -1;
                }
                return vResultado;
            }
            catch (System.Exception ex)
            {
                // Exceptions, including a first column that is not an int, are logged here, and
                // the method returns -1 instead of throwing.
                Metodos.Save_Msg(this, ex.Message, "Next_Identity");
                MsgError = ex.Message;
                return -1;
            }
        }
        #endregion
    }
}
