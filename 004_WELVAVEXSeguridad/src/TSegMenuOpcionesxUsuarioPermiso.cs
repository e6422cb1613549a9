/*
 * Reads and writes rows of the Seg_Menu_Opciones_x_Usuario_Permiso table through the WELVAVEX
 * query builders, using the connection of the inherited transaction. The Cols record is the shared
 * state. Callers fill it before Guardar, Modificar, Eliminar or ListKey, which take their filter
 * values and written values from it, and ListKey overwrites it with the row it finds. Listar and
 * Lista fill ColsList instead, and only Lista joins the module, menu, option and user tables to
 * bring in display names. Every public method except the constructor catches exceptions, stores
 * the text in MsgError and reports failure as false, or as -1 for Next_Identity.
 */
using System;
using System.Collections.Generic;
using System.Data;
using WELVAVEX.AccesoTablas;
using WELVAVEX.AccesoDatos;
using WELVAVEX.Mensajes;
namespace WELVAVEX.Seguridad
{
    /// <summary>
    /// Builds one SQL statement per call and keeps loaded result tables in the inherited _Data set;
    /// the private Record_ methods then map those rows into TRegSegMenuOpcionesxUsuarioPermiso
    /// records.
    /// </summary>
    class TSegMenuOpcionesxUsuarioPermiso : TManagerTable
    {
        /// <summary>
        /// Serves as both input and output: its fields supply the WHERE values and the inserted or
        /// updated values, and ListKey replaces it with the loaded row. Record_Col also reassigns
        /// it, so after Listar or Lista it holds the last row mapped.
        /// </summary>
        public TRegSegMenuOpcionesxUsuarioPermiso Cols { get; set; }
        /// <summary>
        /// Refilled from scratch by Listar and Lista when they succeed; no code path touches it
        /// when a query fails or returns no rows, so it then keeps its earlier entries.
        /// </summary>
        public List<TRegSegMenuOpcionesxUsuarioPermiso> ColsList { get; set; }
        /// <summary>
        /// Starts with an empty Cols, an empty ColsList and an empty MsgError, so a caller reading
        /// them before any operation gets no nulls.
        /// </summary>
        public TSegMenuOpcionesxUsuarioPermiso(Acceso_Generico pConexion) : base(pConexion)
        {
            Cols = new TRegSegMenuOpcionesxUsuarioPermiso();
            ColsList = new List<TRegSegMenuOpcionesxUsuarioPermiso>();
            MsgError = "";
        }
        public bool Modificar()
        {
            try
            {
                bool result = true;
                // Writes only the authorizing user, the state and the two timestamps. Both dates
                // come from TGetDate rather than from Cols, so any values placed in
                // Cols.Opcion_Fec_Autoriza and Cols.Opcion_Fec_Actualiza are ignored here.
                var Sql = new TUpdate(_Transaccion.Conexion);
                Sql.Table = "Seg_Menu_Opciones_x_Usuario_Permiso";
                Sql.SetValue("Usuario_Autoriza", new TValue(Cols.Usuario_Autoriza));
                Sql.SetValue("Opcion_Fec_Autoriza", new TGetDate());
                Sql.SetValue("Opcion_Estado", new TValue(Cols.Opcion_Estado));
                Sql.SetValue("Opcion_Fec_Actualiza", new TGetDate());
                // The row is matched on module, menu, option, user and document key. Modulo_Id is
                // part of the filter, so only rows of the same module sharing these values are updated.
                Sql.Where(new TField("Modulo_Id"), OperadoresFiltros.Igual, new TValue(Cols.Modulo_Id));
                Sql.Where(new TField("Menu_Id"), OperadoresFiltros.Igual, new TValue(Cols.Menu_Id));
                Sql.Where(new TField("Opcion_Id"), OperadoresFiltros.Igual, new TValue(Cols.Opcion_Id));
                Sql.Where(new TField("Usuario_Id"), OperadoresFiltros.Igual, new TValue(Cols.Usuario_Id));
                // Opcion_Fec_Solicita and Consecutivo are not compared, so several requests that
                // share module, menu, option, user and document key are all changed by one call.
                Sql.Where(new TField("Opcion_Documento_Llave"), OperadoresFiltros.Igual, new TValue(Cols.Opcion_Documento_Llave));

                // On failure the builder's error text is logged through Metodos.Save_Msg and
                // copied to MsgError; on success MsgError is not reset and keeps whatever an
                // earlier call left there.
                if (!Sql.Execute())
                {
                    Metodos.Save_Msg(this, Sql.MSG_Error, "Modificar");
                    MsgError = Sql.MSG_Error;
                    result = false;
                }
                return result;
            }
            catch (Exception ex)
            {
                Metodos.Save_Msg(this, ex.Message, "Modificar");
                MsgError = ex.Message;
                return false;
            }
        }
        public bool Eliminar()
        {
            try
            {
                bool result = true;
                // The delete compares twelve stored columns, every one except Consecutivo and
                // Comentario. Cols must therefore carry the row's values exactly as read, and if
                // any one of the twelve differs, nothing matches.
                var Sql = new TDelete(_Transaccion.Conexion);
                Sql.Table = "Seg_Menu_Opciones_x_Usuario_Permiso";
                Sql.Where(new TField("Modulo_Id"), OperadoresFiltros.Igual, new TValue(Cols.Modulo_Id));
                Sql.Where(new TField("Menu_Id"), OperadoresFiltros.Igual, new TValue(Cols.Menu_Id));
                Sql.Where(new TField("Opcion_Id"), OperadoresFiltros.Igual, new TValue(Cols.Opcion_Id));
                Sql.Where(new TField("Usuario_Id"), OperadoresFiltros.Igual, new TValue(Cols.Usuario_Id));
                Sql.Where(new TField("Opcion_Fec_Solicita"), OperadoresFiltros.Igual, new TValue(Cols.Opcion_Fec_Solicita));
                Sql.Where(new TField("Usuario_Autoriza"), OperadoresFiltros.Igual, new TValue(Cols.Usuario_Autoriza));
                // After Modificar, the stored Opcion_Fec_Autoriza and Opcion_Fec_Actualiza hold
                // TGetDate values that Cols does not have, so an Eliminar using that same Cols
                // will not match the row.
                Sql.Where(new TField("Opcion_Fec_Autoriza"), OperadoresFiltros.Igual, new TValue(Cols.Opcion_Fec_Autoriza));
                Sql.Where(new TField("Opcion_Estado"), OperadoresFiltros.Igual, new TValue(Cols.Opcion_Estado));
                Sql.Where(new TField("Opcion_Fec_Actualiza"), OperadoresFiltros.Igual, new TValue(Cols.Opcion_Fec_Actualiza));
                Sql.Where(new TField("Opcion_Documento_Llave"), OperadoresFiltros.Igual, new TValue(Cols.Opcion_Documento_Llave));
                Sql.Where(new TField("Opcion_Documento_Referencia"), OperadoresFiltros.Igual, new TValue(Cols.Opcion_Documento_Referencia));
                Sql.Where(new TField("Opcion_Documento_Validar"), OperadoresFiltros.Igual, new TValue(Cols.Opcion_Documento_Validar));

                if (!Sql.Execute())
                {
                    Metodos.Save_Msg(this, Sql.MSG_Error, "Eliminar");
                    MsgError = Sql.MSG_Error;
                    result = false;
                }
                return result;
            }
            catch (Exception ex)
            {
                Metodos.Save_Msg(this, ex.Message, "Eliminar");
                MsgError = ex.Message;
                return false;
            }
        }
        public bool ListKey()
        {
            try
            {
                // Filters on the same twelve columns as Eliminar, so it finds a row only when Cols
                // holds all of them; Consecutivo and Comentario are read back but never compared.
                var Sql = new TQuery(_Transaccion.Conexion);
                Sql.Selected(new TField("A", "Consecutivo"));
                Sql.Selected(new TField("A", "Modulo_Id"));
                Sql.Selected(new TField("A", "Menu_Id"));
                Sql.Selected(new TField("A", "Opcion_Id"));
                Sql.Selected(new TField("A", "Usuario_Id"));
                Sql.Selected(new TField("A", "Opcion_Fec_Solicita"));
                Sql.Selected(new TField("A", "Usuario_Autoriza"));
                Sql.Selected(new TField("A", "Opcion_Fec_Autoriza"));
                Sql.Selected(new TField("A", "Opcion_Estado"));
                Sql.Selected(new TField("A", "Opcion_Fec_Actualiza"));
                Sql.Selected(new TField("A", "Opcion_Documento_Llave"));
                Sql.Selected(new TField("A", "Opcion_Documento_Referencia"));
                Sql.Selected(new TField("A", "Opcion_Documento_Validar"));
                Sql.Selected(new TField("A", "Comentario"));

                // The name columns are selected as empty constants under the names Record_Col
                // reads, because DataRow.Field throws for a column the table lacks. Only Lista
                // fills real names from the joined tables.
                Sql.Selected(new TValue("", "Modulo_Nombre"));
                Sql.Selected(new TValue("", "Menu_Nombre"));
                Sql.Selected(new TValue("", "Opcion_Nombre"));
                Sql.Selected(new TValue("", "Usuario_Nombre"));

                Sql.From(new TFrom("Seg_Menu_Opciones_x_Usuario_Permiso", "A", true));

                Sql.Where(new TField("A", "Modulo_Id"), OperadoresFiltros.Igual, new TValue(Cols.Modulo_Id));
                Sql.Where(new TField("A", "Menu_Id"), OperadoresFiltros.Igual, new TValue(Cols.Menu_Id));
                Sql.Where(new TField("A", "Opcion_Id"), OperadoresFiltros.Igual, new TValue(Cols.Opcion_Id));
                Sql.Where(new TField("A", "Usuario_Id"), OperadoresFiltros.Igual, new TValue(Cols.Usuario_Id));
                Sql.Where(new TField("A", "Opcion_Fec_Solicita"), OperadoresFiltros.Igual, new TValue(Cols.Opcion_Fec_Solicita));
                Sql.Where(new TField("A", "Usuario_Autoriza"), OperadoresFiltros.Igual, new TValue(Cols.Usuario_Autoriza));
                Sql.Where(new TField("A", "Opcion_Fec_Autoriza"), OperadoresFiltros.Igual, new TValue(Cols.Opcion_Fec_Autoriza));
                Sql.Where(new TField("A", "Opcion_Estado"), OperadoresFiltros.Igual, new TValue(Cols.Opcion_Estado));
                Sql.Where(new TField("A", "Opcion_Fec_Actualiza"), OperadoresFiltros.Igual, new TValue(Cols.Opcion_Fec_Actualiza));
                Sql.Where(new TField("A", "Opcion_Documento_Llave"), OperadoresFiltros.Igual, new TValue(Cols.Opcion_Documento_Llave));
                Sql.Where(new TField("A", "Opcion_Documento_Referencia"), OperadoresFiltros.Igual, new TValue(Cols.Opcion_Documento_Referencia));
                Sql.Where(new TField("A", "Opcion_Documento_Validar"), OperadoresFiltros.Igual, new TValue(Cols.Opcion_Documento_Validar));


                // Only the first matching row goes into Cols through Record_Load; when the filter
                // matches several rows, the others remain only in the table added to _Data.
                if (Sql.Open())
                {
                    if (Sql.RowCount > 0)
                    {
                        _Eof = false;
                        Clear();
                        _Data.Tables.Add(Sql.Data);
                        // If Record_Col throws, for example on a null date, the catch below
                        // returns false even though the result table has already been added to
                        // _Data.
                        Record_Load();
                        return true;
                    }
                    else
                    {
                        Metodos.Save_Msg(this, "No se encontró el registro", "ListKey");
                        MsgError = Sql.MSG_Error;
                        return false;
                    }
                }
                else
                {
                    Metodos.Save_Msg(this, Sql.MSG_Error, "ListKey");
                    MsgError = Sql.MSG_Error;
                    return false;
                }
            }
            catch (Exception ex)
            {
                Metodos.Save_Msg(this, ex.Message, "ListKey");
                MsgError = ex.Message;
                return false;
            }
        }
        public bool Guardar()
        {
            try
            {
                bool result = true;
                // Every column is written straight from Cols, including Consecutivo, which this
                // method does not generate, so it has to be set in Cols before the call. The four
                // name fields are not stored.
                var Sql = new TInsert(_Transaccion.Conexion);
                Sql.Table = "Seg_Menu_Opciones_x_Usuario_Permiso";
                Sql.Into("Consecutivo", new TValue(Cols.Consecutivo));
                Sql.Into("Modulo_Id", new TValue(Cols.Modulo_Id));
                Sql.Into("Menu_Id", new TValue(Cols.Menu_Id));
                Sql.Into("Opcion_Id", new TValue(Cols.Opcion_Id));
                Sql.Into("Usuario_Id", new TValue(Cols.Usuario_Id));
                Sql.Into("Opcion_Fec_Solicita", new TValue(Cols.Opcion_Fec_Solicita));
                Sql.Into("Usuario_Autoriza", new TValue(Cols.Usuario_Autoriza));
                Sql.Into("Opcion_Fec_Autoriza", new TValue(Cols.Opcion_Fec_Autoriza));
                Sql.Into("Opcion_Estado", new TValue(Cols.Opcion_Estado));
                Sql.Into("Opcion_Fec_Actualiza", new TValue(Cols.Opcion_Fec_Actualiza));
                Sql.Into("Opcion_Documento_Llave", new TValue(Cols.Opcion_Documento_Llave));
                Sql.Into("Opcion_Documento_Referencia", new TValue(Cols.Opcion_Documento_Referencia));
                Sql.Into("Opcion_Documento_Validar", new TValue(Cols.Opcion_Documento_Validar));
                Sql.Into("Comentario", new TValue(Cols.Comentario));

                if (!Sql.Execute())
                {
                    Metodos.Save_Msg(this, Sql.MSG_Error, "Guardar");
                    MsgError = Sql.MSG_Error;
                    result = false;
                }
                return result;
            }
            catch (Exception ex)
            {
                Metodos.Save_Msg(this, ex.Message, "Guardar");
                MsgError = ex.Message;
                return false;
            }
        }

        /// <summary>
        /// Same equality filter as ListKey except that Opcion_Fec_Actualiza is not compared.
        /// Matching rows replace the contents of ColsList.
        /// </summary>
        public bool Listar(ParamFilter pParam)
        {
            try
            {
                // Like ListKey, this selects empty placeholders for the four name columns, so
                // entries in ColsList carry empty names.
                var Sql = new TQuery(_Transaccion.Conexion);
                Sql.Selected(new TField("A", "Consecutivo"));
                Sql.Selected(new TField("A", "Modulo_Id"));
                Sql.Selected(new TField("A", "Menu_Id"));
                Sql.Selected(new TField("A", "Opcion_Id"));
                Sql.Selected(new TField("A", "Usuario_Id"));
                Sql.Selected(new TField("A", "Opcion_Fec_Solicita"));
                Sql.Selected(new TField("A", "Usuario_Autoriza"));
                Sql.Selected(new TField("A", "Opcion_Fec_Autoriza"));
                Sql.Selected(new TField("A", "Opcion_Estado"));
                Sql.Selected(new TField("A", "Opcion_Fec_Actualiza"));
                Sql.Selected(new TField("A", "Opcion_Documento_Llave"));
                Sql.Selected(new TField("A", "Opcion_Documento_Referencia"));
                Sql.Selected(new TField("A", "Opcion_Documento_Validar"));
                Sql.Selected(new TField("A", "Comentario"));

                Sql.Selected(new TValue("", "Modulo_Nombre"));
                Sql.Selected(new TValue("", "Menu_Nombre"));
                Sql.Selected(new TValue("", "Opcion_Nombre"));
                Sql.Selected(new TValue("", "Usuario_Nombre"));

                Sql.From(new TFrom("Seg_Menu_Opciones_x_Usuario_Permiso", "A", true));
                Sql.Where(new TField("A", "Modulo_Id"), OperadoresFiltros.Igual, new TValue(Cols.Modulo_Id));
                Sql.Where(new TField("A", "Menu_Id"), OperadoresFiltros.Igual, new TValue(Cols.Menu_Id));
                Sql.Where(new TField("A", "Opcion_Id"), OperadoresFiltros.Igual, new TValue(Cols.Opcion_Id));
                Sql.Where(new TField("A", "Usuario_Id"), OperadoresFiltros.Igual, new TValue(Cols.Usuario_Id));
                Sql.Where(new TField("A", "Opcion_Fec_Solicita"), OperadoresFiltros.Igual, new TValue(Cols.Opcion_Fec_Solicita));
                Sql.Where(new TField("A", "Usuario_Autoriza"), OperadoresFiltros.Igual, new TValue(Cols.Usuario_Autoriza));
                Sql.Where(new TField("A", "Opcion_Fec_Autoriza"), OperadoresFiltros.Igual, new TValue(Cols.Opcion_Fec_Autoriza));
                Sql.Where(new TField("A", "Opcion_Estado"), OperadoresFiltros.Igual, new TValue(Cols.Opcion_Estado));
                Sql.Where(new TField("A", "Opcion_Documento_Llave"), OperadoresFiltros.Igual, new TValue(Cols.Opcion_Documento_Llave));
                Sql.Where(new TField("A", "Opcion_Documento_Referencia"), OperadoresFiltros.Igual, new TValue(Cols.Opcion_Documento_Referencia));
                Sql.Where(new TField("A", "Opcion_Documento_Validar"), OperadoresFiltros.Igual, new TValue(Cols.Opcion_Documento_Validar));

                // An empty result is reported only through MsgError, without Save_Msg, and Clear
                // is not run, so _Data and ColsList keep their earlier contents.
                if (Sql.Open())
                {
                    if (Sql.RowCount > 0)
                    {
                        Clear();
                        _Data.Tables.Add(Sql.Data);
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
                    Metodos.Save_Msg(this, Sql.MSG_Error, "Listar");
                    MsgError = Sql.MSG_Error;
                    return false;
                }
            }
            catch (Exception ex)
            {
                Metodos.Save_Msg(this, ex.Message, "Listar");
                MsgError = ex.Message;
                return false;
            }
        }
        public bool Lista()
        {
            try
            {
                // Left joins keep every matching permission row even when its module, menu, option
                // or user has no match; the missing name then comes back as null through
                // Field<string>.
                var pJoin = new TJoin(TTipoJoin.Left, $"[Seg_Modulo]", "B");
                pJoin.Where(new TField("B", "Modulo_Id"), OperadoresFiltros.Igual, new TField("A", "Modulo_Id"));
                var pJoin1 = new TJoin(TTipoJoin.Left, $"[Seg_Menu]", "C");
                // Menus are joined on both module and menu, and options on module, menu and
                // option, so the same menu or option number under another module does not match.
                pJoin1.Where(new TField("C", "Modulo_Id"), OperadoresFiltros.Igual, new TField("A", "Modulo_Id"));
                pJoin1.Where(new TField("C", "Menu_Id"), OperadoresFiltros.Igual, new TField("A", "Menu_Id"));
                var pJoin2 = new TJoin(TTipoJoin.Left, $"[Seg_Menu_Opciones]", "D");
                pJoin2.Where(new TField("D", "Modulo_Id"), OperadoresFiltros.Igual, new TField("A", "Modulo_Id"));
                pJoin2.Where(new TField("D", "Menu_Id"), OperadoresFiltros.Igual, new TField("A", "Menu_Id"));
                pJoin2.Where(new TField("D", "Opcion_Id"), OperadoresFiltros.Igual, new TField("A", "Opcion_Id"));
                var pJoin3 = new TJoin(TTipoJoin.Left, $"[Seg_Usuario]", "E");
                pJoin3.Where(new TField("E", "Usuario_Id"), OperadoresFiltros.Igual, new TField("A", "Usuario_Id"));

                var Sql = new TQuery(_Transaccion.Conexion);
                Sql.Selected(new TField("A", "Consecutivo"));
                Sql.Selected(new TField("A", "Modulo_Id"));
                Sql.Selected(new TField("A", "Menu_Id"));
                Sql.Selected(new TField("A", "Opcion_Id"));
                Sql.Selected(new TField("A", "Usuario_Id"));
                Sql.Selected(new TField("A", "Opcion_Fec_Solicita"));
                Sql.Selected(new TField("A", "Usuario_Autoriza"));
                Sql.Selected(new TField("A", "Opcion_Fec_Autoriza"));
                Sql.Selected(new TField("A", "Opcion_Estado"));
                Sql.Selected(new TField("A", "Opcion_Fec_Actualiza"));
                Sql.Selected(new TField("A", "Opcion_Documento_Llave"));
                Sql.Selected(new TField("A", "Opcion_Documento_Referencia"));
                Sql.Selected(new TField("A", "Opcion_Documento_Validar"));
                Sql.Selected(new TField("A", "Comentario"));

                Sql.Selected(new TField("B", "Modulo_Nombre", "Modulo_Nombre"));
                Sql.Selected(new TField("C", "Menu_Nombre", "Menu_Nombre"));
                Sql.Selected(new TField("D", "Opcion_Nombre", "Opcion_Nombre"));
                Sql.Selected(new TField("E", "Usuario_Nombre", "Usuario_Nombre"));

                Sql.From(new TFrom("Seg_Menu_Opciones_x_Usuario_Permiso", "A", true));
                Sql.From(pJoin);
                Sql.From(pJoin1);
                Sql.From(pJoin2);
                Sql.From(pJoin3);
                // Unlike Listar, this ignores Cols entirely and returns only rows whose
                // Opcion_Estado equals PE, ordered by Consecutivo.
                Sql.Where(new TField("A", "Opcion_Estado"), OperadoresFiltros.Igual, new TValue("PE"));
                Sql.OrdenBy(new TField("A", "Consecutivo"));
                if (Sql.Open())
                {
                    if (Sql.RowCount > 0)
                    {
                        Clear();
                        _Data.Tables.Add(Sql.Data);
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
                    Metodos.Save_Msg(this, Sql.MSG_Error, "Listar");
                    MsgError = Sql.MSG_Error;
                    return false;
                }
            }
            catch (Exception ex)
            {
                Metodos.Save_Msg(this, ex.Message, "Listar");
                MsgError = ex.Message;
                return false;
            }
        }
        /// <summary>
        /// Empties ColsList, then adds one record per row of the first table in _Data. Callers run
        /// Clear first so that table is the query just opened.
        /// </summary>
        private void Record_Load_List()
        {
            // Record_Col creates a new record for each row, so the list entries are distinct
            // objects. Cols ends up as the same instance as the last entry, which means editing
            // Cols afterwards also changes that entry.
            ColsList.Clear();
            foreach (DataRow pItem in _Data.Tables[0].Rows)
            {
                var pCols = new TRegSegMenuOpcionesxUsuarioPermiso();
                pCols = Record_Col(pItem);
                ColsList.Add(pCols);
            }
        }
        private void Record_Load()
        {
            // Takes row 0 only; callers reach this after checking RowCount > 0, so the index
            // exists.
            Cols = new TRegSegMenuOpcionesxUsuarioPermiso();
            Cols = Record_Col(_Data.Tables[0].Rows[0]);
        }
        /// <summary>
        /// Value-type columns are read with non-nullable Field&lt;T&gt;. A DBNull in Consecutivo,
        /// any Int16 id, Usuario_Autoriza or any of the three dates therefore throws
        /// InvalidCastException. So does a stored type that differs from the requested one, such as
        /// an int column read as Int16. String columns return null instead. Any exception reaches
        /// the caller's catch block.
        /// </summary>
        private TRegSegMenuOpcionesxUsuarioPermiso Record_Col(DataRow pItem)
        {
            // Writes into the Cols property itself rather than into a local, so every mapping
            // replaces the current record.
            Cols = new TRegSegMenuOpcionesxUsuarioPermiso();
            Cols.Consecutivo = pItem.Field<int>("Consecutivo");
            Cols.Modulo_Id = pItem.Field<Int16>("Modulo_Id");
            Cols.Menu_Id = pItem.Field<Int16>("Menu_Id");
            Cols.Opcion_Id = pItem.Field<Int16>("Opcion_Id");
            Cols.Usuario_Id = pItem.Field<Int16>("Usuario_Id");
            Cols.Opcion_Fec_Solicita = pItem.Field<DateTime>("Opcion_Fec_Solicita");
            Cols.Usuario_Autoriza = pItem.Field<Int16>("Usuario_Autoriza");
            Cols.Opcion_Fec_Autoriza = pItem.Field<DateTime>("Opcion_Fec_Autoriza");
            Cols.Opcion_Estado = pItem.Field<string>("Opcion_Estado");
            Cols.Opcion_Fec_Actualiza = pItem.Field<DateTime>("Opcion_Fec_Actualiza");
            Cols.Opcion_Documento_Llave = pItem.Field<string>("Opcion_Documento_Llave");
            Cols.Opcion_Documento_Referencia = pItem.Field<string>("Opcion_Documento_Referencia");
            Cols.Opcion_Documento_Validar = pItem.Field<string>("Opcion_Documento_Validar");
            Cols.Comentario = pItem.Field<string>("Comentario");

            Cols.Modulo_Nombre = pItem.Field<string>("Modulo_Nombre");
            Cols.Menu_Nombre = pItem.Field<string>("Menu_Nombre");
            Cols.Opcion_Nombre = pItem.Field<string>("Opcion_Nombre");
            Cols.Usuario_Nombre = pItem.Field<string>("Usuario_Nombre");
            return Cols;
        }
        public int Next_Identity()
        {
            try
            {
                // -1 signals failure to the caller, both when the procedure fails and when any
                // exception is caught.
                int _Id = -1;

                var Sql = new TStoreProcedure(_Transaccion.Conexion);
                // The first column of the first returned row is read as the next number, so it
                // must be an int. If it is not an int, or if the procedure returns no rows, Field
                // or Rows[0] throws and the catch returns -1.
                Sql.ResultData = true;
                Sql.SpName = "PL_Consecutivo";
                if (Sql.Execute())
                {
                    // The result table is renamed and kept in _Data, replacing an earlier
                    // "Consecutivo" table and added after any other tables already there.
                    Sql.Data.TableName = "Consecutivo";
                    // Removing first is needed because DataSet.Tables.Add throws
                    // DuplicateNameException when a table of that name is already present, as it
                    // is from the second call on.
                    if (_Data.Tables.Contains("Consecutivo"))
                        _Data.Tables.Remove("Consecutivo");
                    _Data.Tables.Add(Sql.Data);
                    _Id = Sql.Data.Rows[0].Field<int>(0);
                }
                else
                {
                    // This failure path sets MsgError but does not log through Save_Msg, unlike
                    // the catch below.
                    MsgError = Sql.MSG_Error;
                    _Id = -1;
                }
                return _Id;
            }
            catch (Exception ex)
            {
                Metodos.Save_Msg(this, ex.Message, "Next_Identity");
                MsgError = ex.Message;
                return -1;
            }
        }
    }
}
