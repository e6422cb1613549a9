/*
 * Maintains the menu-by-user table, whose rows link a module, menu, role and user id with an
 * update date. It uses the same stateful pattern as the role variant: key values go into Cols, an
 * operation runs, and results land in Cols, ColsList or MsgError. Insert, Remove, ListKey and List
 * work on all four ids in Cols, and query results pass through the base class's _Data and
 * Record_Col. Lista ignores Cols and returns a DataTable of one module's menus joined to one
 * user's assignments. Actualizar_Menu_Usuario rewrites a list of assignments inside a transaction,
 * deleting first and then inserting, and rolls everything back if any statement fails.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using TRegSegMenuxUsuario = WELVAVEX.AccesoTablas.TRegSegMenuXUsuario;

namespace WELVAVEX.Seguridad
{
    using global::WELVAVEX.AccesoTablas;
    using global::WELVAVEX.AccesoDatos;
    using global::System.Data;

    public class TSegMenuxUsuario : TManagerTable
    {
        /// <summary>
        /// Holds the input keys for every Cols-based operation and, after ListKey, the loaded row.
        /// Record_Col replaces it for each row it maps.
        /// </summary>
        public TRegSegMenuxUsuario Cols { get; set; }
        public List<TRegSegMenuxUsuario> ColsList { get; set; }

        public TSegMenuxUsuario(Acceso_Generico pConexion) : base(pConexion)
        {
            Cols = new TRegSegMenuxUsuario
            {
            };
            ColsList = new List<TRegSegMenuxUsuario>();

            // Only failures write MsgError, so a successful call after a failed one leaves the old
            // message in place.
            MsgError = "";
        }

        public bool Modify()
        {
            return false;
        }

        /// <summary>
        /// Deletes the rows whose module, menu, role and user ids all equal those in Cols. Returns
        /// false with MsgError set when Execute fails.
        /// </summary>
        public bool Remove()
        {
            try
            {
                bool flag = true;
                TDelete d = new TDelete(_Transaccion.Conexion);
                d.Table = Seg_Menu_x_Usuario._NombreTabla;
                d.Where(new TField(Seg_Menu_x_Usuario.Modulo_Id), OperadoresFiltros.Igual, new TValue(Cols.Modulo_Id));
                d.Where(new TField(Seg_Menu_x_Usuario.Menu_Id), OperadoresFiltros.Igual, new TValue(Cols.Menu_Id));
                d.Where(new TField(Seg_Menu_x_Usuario.Rol_Id), OperadoresFiltros.Igual, new TValue(Cols.Rol_Id));
                d.Where(new TField(Seg_Menu_x_Usuario.Usuario_Id), OperadoresFiltros.Igual, new TValue(Cols.Usuario_Id));
                if (!d.Execute())
                {
                    Mensajes.Metodos.Save_Msg(this, d.MSG_Error, "Eliminar");
                    MsgError = d.MSG_Error;
                    flag = false;

                }
                return flag;
            }
            catch (Exception ex) { Mensajes.Metodos.Save_Msg(this, ex.Message, "Remove"); MsgError = ex.Message; return false; }
        }

        /// <summary>
        /// Loads into Cols the first row whose four ids match those in Cols. When nothing matches
        /// it returns false, with Save_Msg given the not-found text and MsgError given the query's
        /// message.
        /// </summary>
        public bool ListKey()
        {
            try
            {
                TRegSegMenuxUsuario kReg = new TRegSegMenuxUsuario();

                TQuery v = new TQuery(_Transaccion.Conexion);
                v.Selected(new TField("A", Seg_Menu_x_Usuario.Modulo_Id));
                v.Selected(new TField("A", Seg_Menu_x_Usuario.Menu_Id));
                v.Selected(new TField("A", Seg_Menu_x_Usuario.Rol_Id));
                v.Selected(new TField("A", Seg_Menu_x_Usuario.Usuario_Id));
                v.Selected(new TField("A", Seg_Menu_x_Usuario.MxU_Fec_Actualizacion));
                v.From(new TFrom(Seg_Menu_x_Usuario._NombreTabla, "A", true));
                v.Where(new TField("A", Seg_Menu_x_Usuario.Modulo_Id), OperadoresFiltros.Igual, new TValue(Cols.Modulo_Id));
                v.Where(new TField("A", Seg_Menu_x_Usuario.Menu_Id), OperadoresFiltros.Igual, new TValue(Cols.Menu_Id));
                v.Where(new TField("A", Seg_Menu_x_Usuario.Rol_Id), OperadoresFiltros.Igual, new TValue(Cols.Rol_Id));
                v.Where(new TField("A", Seg_Menu_x_Usuario.Usuario_Id), OperadoresFiltros.Igual, new TValue(Cols.Usuario_Id));

                if (v.Open())
                {
                    if (v.RowCount > 0)
                    {
                        _Eof = false;

                        // Record_Load reads _Data.Tables[0], so Clear runs first and the query
                        // table becomes the first table.
                        Clear();
                        _Data.Tables.Add(v.Data);

                        Record_Load();
                        return true;
                    }
                    else
                    {
                        Mensajes.Metodos.Save_Msg(this, "No se encontró el registro", "ListKey");
                        MsgError = v.MSG_Error;
                        return false;
                    }
                }
                else
                {
                    Mensajes.Metodos.Save_Msg(this, v.MSG_Error, "ListKey");
                    MsgError = v.MSG_Error;
                    return false;
                }
            }
            catch (Exception ex) { Mensajes.Metodos.Save_Msg(this, ex.Message, "ListKey"); MsgError = ex.Message; return false; }
        }

        /// <summary>
        /// Inserts the four ids from Cols and returns false with MsgError set when Execute fails.
        /// </summary>
        public bool Insert()
        {
            try
            {
                bool flag = true;
                TInsert v = new TInsert(_Transaccion.Conexion);
                v.Table = Seg_Menu_x_Usuario._NombreTabla;
                v.Into(Seg_Menu_x_Usuario.Modulo_Id, new TValue(Cols.Modulo_Id));
                v.Into(Seg_Menu_x_Usuario.Menu_Id, new TValue(Cols.Menu_Id));
                v.Into(Seg_Menu_x_Usuario.Rol_Id, new TValue(Cols.Rol_Id));
                v.Into(Seg_Menu_x_Usuario.Usuario_Id, new TValue(Cols.Usuario_Id));
                // The server sets the update date, and Cols.Fec_Actualizacion is ignored.
                v.Into(Seg_Menu_x_Usuario.MxU_Fec_Actualizacion, new TGetDate());
                if (!v.Execute())
                {
                    Mensajes.Metodos.Save_Msg(this, v.MSG_Error, "Guardar");
                    MsgError = v.MSG_Error;
                    flag = false;

                }
                return flag;
            }
            catch (Exception ex) { Mensajes.Metodos.Save_Msg(this, ex.Message, "Guardar"); MsgError = ex.Message; return false; }
        }

        /// <summary>
        /// Each successful call replaces the contents of ColsList.
        /// </summary>
        public bool List()
        {
            try
            {
                List<TRegSegMenuxUsuario> listaReg = new List<TRegSegMenuxUsuario>();

                TQuery v = new TQuery(_Transaccion.Conexion);
                v.Selected(new TField("A", Seg_Menu_x_Usuario.Modulo_Id));
                v.Selected(new TField("A", Seg_Menu_x_Usuario.Menu_Id));
                v.Selected(new TField("A", Seg_Menu_x_Usuario.Rol_Id));
                v.Selected(new TField("A", Seg_Menu_x_Usuario.Usuario_Id));
                v.Selected(new TField("A", Seg_Menu_x_Usuario.MxU_Fec_Actualizacion));
                v.From(new TFrom(Seg_Menu_x_Usuario._NombreTabla, "A", true));
                // All four ids are compared for equality, with no skip for zero, so this query
                // returns only rows of one exact key.
                v.Where(new TField("A", Seg_Menu_x_Usuario.Modulo_Id), OperadoresFiltros.Igual, new TValue(Cols.Modulo_Id));
                v.Where(new TField("A", Seg_Menu_x_Usuario.Menu_Id), OperadoresFiltros.Igual, new TValue(Cols.Menu_Id));
                v.Where(new TField("A", Seg_Menu_x_Usuario.Rol_Id), OperadoresFiltros.Igual, new TValue(Cols.Rol_Id));
                v.Where(new TField("A", Seg_Menu_x_Usuario.Usuario_Id), OperadoresFiltros.Igual, new TValue(Cols.Usuario_Id));
                if (v.Open())
                {
                    if (v.RowCount > 0)
                    {
                        _Eof = false;

                        Clear();
                        _Data.Tables.Add(v.Data);

                        Record_Load_List();
                        return true;
                    }

                    // An empty result sets MsgError without logging and leaves ColsList and _Data
                    // as they were.
                    MsgError = "No hay datos por mostrar";
                    return false;

                }
                else
                {
                    Mensajes.Metodos.Save_Msg(this, v.MSG_Error, "List");
                    MsgError = v.MSG_Error;
                    return false;
                }
            }
            catch (Exception ex) { Mensajes.Metodos.Save_Msg(this, ex.Message, "Listar"); MsgError = ex.Message; return false; }
        }

        /// <summary>
        /// Returns the menus of module pModulo_Id that are assigned to user pUsuarioID, with the
        /// columns ID, Padre, Nombre, Imagen and UsuarioID. The result is an empty DataTable when
        /// nothing matches and null when an exception is caught.
        /// </summary>
        public System.Data.DataTable Lista(int pModulo_Id, int pUsuarioID)
        {
            DataTable dt = new DataTable();

            try
            {
                // Because this is an inner join, a menu row appears once for each matching
                // assignment row of the user. For example, a menu assigned to the user under two
                // roles comes back twice.
                TJoin j = new TJoin(TTipoJoin.Inner, Seg_Menu_x_Usuario._NombreTabla, "B");
                j.Where(new TField("A", Seg_Menu.Menu_Id), OperadoresFiltros.Igual, new TField("B", Seg_Menu_x_Usuario.Menu_Id));
                j.Where(new TField("A", Seg_Menu.Modulo_Id), OperadoresFiltros.Igual, new TField("B", Seg_Menu_x_Usuario.Modulo_Id));
                // The user condition sits in the join rather than in the WHERE clause. For an
                // inner join both placements keep the same rows.
                j.Where(new TField("B", Seg_Menu_x_Usuario.Usuario_Id), OperadoresFiltros.Igual, new TValue(pUsuarioID));
              
                TQuery q = new TQuery(_Transaccion.Conexion);
                q.Selected(new TField("A", Seg_Menu.Menu_Id, "ID"));
                q.Selected(new TField("A", Seg_Menu.Menu_Padre, "Padre"));
                q.Selected(new TField("A", Seg_Menu.Menu_Nombre_Corto, "Nombre"));
                q.Selected(new TField("A", Seg_Menu.Menu_Imagen, "Imagen"));
                q.Selected(new TField("B", Seg_Menu_x_Usuario.Usuario_Id, "UsuarioID"));

                q.From(new TFrom(Seg_Menu._NombreTabla,"A",true));
                q.From(j);

                // The WHERE clause holds only the module filter, and that filter applies to menu
                // table A.
                q.Where(new TField("A", Seg_Menu.Modulo_Id),OperadoresFiltros.Igual,new TValue(pModulo_Id));
                if (q.Open())
                {
                    // When the query returns no rows, dt stays as the empty table created above.
                    if (q.Data.Rows.Count>0)
                    {
                        dt = q.Data;
                    }
                }
                else
                {
                    throw new Exception(MsgError);
                }
                return dt;
            }
            catch (Exception ex) { Mensajes.Metodos.Save_Msg(this, "Metodo Lista en Clase TSegMenuXUsuario", ex.Message); MsgError = ex.Message; return null; }
        }
        /// <summary>
        /// Replaces the assignments described by dt in one transaction: it first deletes the rows
        /// matching each item's module, role and user, and then inserts each item. Returns true
        /// after the commit. On any exception it rolls back, logs the message and returns false.
        /// </summary>
        public bool Actualizar_Menu_Usuario(List<TRegSegMenuxUsuario> dt)
        {
            try
            {
                this._Transaccion.BeginTransaction();

                TDelete query = new TDelete(_Transaccion.Conexion);
                query.Table = Seg_Menu_x_Usuario._NombreTabla;
                foreach (var item in dt)
                {
                    // Menu_Id is not part of the delete condition, so each item clears all menus
                    // for its module, role and user. Example: the items (module 1, menu 5, role 2,
                    // user 7) and (1, 6, 2, 7) delete the same group, so the second delete finds
                    // nothing, and the two inserts then add menus 5 and 6.
                    query.Where(new TField(Seg_Menu_x_Usuario.Modulo_Id), OperadoresFiltros.Igual, new TValue(item.Modulo_Id));
                    query.Where(new TField(Seg_Menu_x_Usuario.Rol_Id), OperadoresFiltros.Igual, new TValue(item.Rol_Id));
                    query.Where(new TField(Seg_Menu_x_Usuario.Usuario_Id), OperadoresFiltros.Igual, new TValue(item.Usuario_Id));

                    if (!query.Execute())
                    {
                        // The builder is cleared after every item, including before the throw, and
                        // one object serves the whole loop.
                        query.Clear();
                        throw new Exception(MsgError);
                    }
                    query.Clear();

                }

                // Inserts start only after all deletes have run, so no delete can remove a row
                // that was inserted for an earlier item in the same list.
                TInsert Insert_X_Usuario = new TInsert(_Transaccion.Conexion);

                foreach (var item in dt)
                {
                    Insert_X_Usuario.Table = Seg_Menu_x_Usuario._NombreTabla;
                    Insert_X_Usuario.Into(Seg_Menu_x_Usuario.Modulo_Id, new TValue(item.Modulo_Id));
                    Insert_X_Usuario.Into(Seg_Menu_x_Usuario.Menu_Id, new TValue(item.Menu_Id));
                    Insert_X_Usuario.Into(Seg_Menu_x_Usuario.Rol_Id, new TValue(item.Rol_Id));
                    // This insert sets only the four ids and gives no value to the update-date
                    // column, unlike Insert.
                    Insert_X_Usuario.Into(Seg_Menu_x_Usuario.Usuario_Id, new TValue(item.Usuario_Id));
                    if (!Insert_X_Usuario.Execute())
                    {
                        Insert_X_Usuario.Clear();
                        throw new Exception(MsgError);
                    }
                    Insert_X_Usuario.Clear();
                }
                // The commit is reached only when every delete and insert has succeeded. An empty
                // dt commits a transaction with no statements.
                this._Transaccion.Commit();
                return true;
            }
            catch (Exception ex)
            { this._Transaccion.RollBack(); Mensajes.Metodos.Save_Msg(this, ex.Message, "Actualizar_Menu_Usuario"); return false; }
        }
        /// <summary>
        /// Clears ColsList and adds one record per row of _Data.Tables[0]. Because Record_Col also
        /// writes Cols, Cols ends up holding the last row's record.
        /// </summary>
        private void Record_Load_List()
        {
            ColsList.Clear();
            foreach (DataRow dr in _Data.Tables[0].Rows)
            {
                TRegSegMenuxUsuario row = new TRegSegMenuxUsuario();
                row = Record_Col(dr);
                ColsList.Add(row);
            }
        }

        private void Record_Load()
        {
            Cols = new TRegSegMenuxUsuario();
            Cols = Record_Col(_Data.Tables[0].Rows[0]);
        }

        /// <summary>
        /// Maps a row to a new record and stores it in Cols as well. All four ids are read as Int16
        /// and the date as DateTime, so another column type or a null makes Field&lt;T&gt; throw.
        /// </summary>
        private TRegSegMenuxUsuario Record_Col(DataRow pItem)
        {
            Cols = new TRegSegMenuxUsuario();
            Cols.Modulo_Id = pItem.Field<Int16>(Seg_Menu_x_Usuario.Modulo_Id);
            Cols.Menu_Id = pItem.Field<Int16>(Seg_Menu_x_Usuario.Menu_Id);
            Cols.Rol_Id = pItem.Field<Int16>(Seg_Menu_x_Usuario.Rol_Id);
            Cols.Usuario_Id = pItem.Field<Int16>(Seg_Menu_x_Usuario.Usuario_Id);
            Cols.Fec_Actualizacion = pItem.Field<DateTime>(Seg_Menu_x_Usuario.MxU_Fec_Actualizacion);

            return Cols;
        }

        /// <summary>
        /// Returns -1 on failure. The consecutive-number table stays in _Data until the next Clear
        /// or the next successful call, which replaces it.
        /// </summary>
        public int Next_Identity()
        {
            try
            {
                int id=-1;
                TStoreProcedure varTSp = new TStoreProcedure(_Transaccion.Conexion);
                varTSp.ResultData = true;
                varTSp.SpName = "PL_Consecutivo";

                if (varTSp.Execute())
                {
                    // The name lets a later call find and remove this table, since a DataSet
                    // rejects two tables with the same name.
                    varTSp.Data.TableName = "Consecutivo";
                    if (_Data.Tables.Contains("Consecutivo")) _Data.Tables.Remove("Consecutivo");
                    _Data.Tables.Add(varTSp.Data);
                    // The value must be an int in the first column of the first row. If there are
                    // no rows, Rows[0] throws and the catch returns -1.
                    id = varTSp.Data.Rows[0].Field<int>(0);
                }
                else
                {
                    MsgError = varTSp.MSG_Error;
                    id = -1;
                }

                return id;
            }
            catch (Exception ex) { Mensajes.Metodos.Save_Msg(this, ex.Message, "Next_Identity"); MsgError = ex.Message; return -1; }
        }

    }
}
