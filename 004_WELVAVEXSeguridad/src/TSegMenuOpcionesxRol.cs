/*
 * Reads and writes rows of the Seg_Menu_Opciones_x_Rol table, each keyed by module, menu, option
 * and role, using the query builders on the base table manager's connection. Modificar, Eliminar
 * and ListKey take their key from the current record in Cols, Guardar inserts that record, and
 * Listar filters by whichever ParamFilter values are positive. Queries that return rows put their
 * result table into the shared data set and load it into Cols or ColsList. Each public method
 * signals failure by returning false, or -1 for Next_Identity, and leaves the reason in MsgError.
 */
using WELVAVEX.AccesoDatos;
using WELVAVEX.AccesoTablas;
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;

namespace WELVAVEX.Seguridad
{
    public class TSegMenuOpcionesxRol : TManagerTable
    {
        /// <summary>
        /// Current record: the key source for Modificar, Eliminar, ListKey and Guardar, and the
        /// target of ListKey. Record_Col also overwrites it for every row it reads, so after Listar
        /// it holds the last row listed.
        /// </summary>
        public TRegSegMenuOpcionesxRol Cols { get; set; }
        /// <summary>
        /// Rows loaded by the last successful Listar, rebuilt on each such call.
        /// </summary>
        public List<TRegSegMenuOpcionesxRol> ColsList { get; set; }

        /// <summary>
        /// Starts with an empty record, an empty list and no error text, so callers can fill Cols
        /// before the first call.
        /// </summary>
        public TSegMenuOpcionesxRol(Acceso_Generico pConexion) : base(pConexion)
        {
            this.Cols = new TRegSegMenuOpcionesxRol();
            this.ColsList = new List<TRegSegMenuOpcionesxRol>();
            this.MsgError = "";
        }

        /// <summary>
        /// Only the timestamp column is set, because every other column is part of the key used to
        /// find the row, so this call just refreshes MOxR_Fec_Actualizacion for one role's option.
        /// </summary>
        public bool Modificar()
        {
            try
            {
                bool Ok = true;
                TUpdate TSql = new TUpdate(this._Transaccion.Conexion);
                TSql.Table = "Seg_Menu_Opciones_x_Rol";
                // The time comes from TGetDate, not a DateTime built in this process.
                TSql.SetValue("MOxR_Fec_Actualizacion", new TGetDate());
                // All four key columns are matched, so the update targets at most the row whose
                // key matches Cols exactly.
                TSql.Where(new TField("Modulo_Id"), OperadoresFiltros.Igual, new TValue(Cols.Modulo_Id));
                TSql.Where(new TField("Menu_Id"), OperadoresFiltros.Igual, new TValue(Cols.Menu_Id));
                TSql.Where(new TField("Opcion_Id"), OperadoresFiltros.Igual, new TValue(Cols.Opcion_Id));
                TSql.Where(new TField("Rol_Id"), OperadoresFiltros.Igual, new TValue(Cols.Rol_Id));

                if (!TSql.Execute())
                {
                    WELVAVEX.Mensajes.Metodos.Save_Msg(this, TSql.MSG_Error, "Modificar");
                    this.MsgError = TSql.MSG_Error;
                    Ok = false;
                }
                return Ok;
            }
            catch (global::System.Exception ex)
            {
                WELVAVEX.Mensajes.Metodos.Save_Msg(this, ex.Message, "Modificar");
                this.MsgError = ex.Message;
                return false;
            }

        }

        /// <summary>
        /// Deletes the row whose four key columns match Cols. It returns false only when Execute
        /// fails or throws.
        /// </summary>
        public bool Eliminar()
        {
            try
            {
                bool Ok = true;
                TDelete TSql = new TDelete(this._Transaccion.Conexion);
                TSql.Table = "Seg_Menu_Opciones_x_Rol";
                TSql.Where(new TField("Modulo_Id"), OperadoresFiltros.Igual, new TValue(Cols.Modulo_Id));
                TSql.Where(new TField("Menu_Id"), OperadoresFiltros.Igual, new TValue(Cols.Menu_Id));
                TSql.Where(new TField("Opcion_Id"), OperadoresFiltros.Igual, new TValue(Cols.Opcion_Id));
                TSql.Where(new TField("Rol_Id"), OperadoresFiltros.Igual, new TValue(Cols.Rol_Id));

                if (!TSql.Execute())
                {
                    WELVAVEX.Mensajes.Metodos.Save_Msg(this, TSql.MSG_Error, "Eliminar");
                    this.MsgError = TSql.MSG_Error;
                    Ok = false;
                }
                return Ok;
            }
            catch (global::System.Exception ex)
            {
                WELVAVEX.Mensajes.Metodos.Save_Msg(this, ex.Message, "Eliminar");
                this.MsgError = ex.Message;
                return false;
            }

        }

        /// <summary>
        /// Loads the single row matching the full key in Cols back into Cols, which also refreshes
        /// its timestamp. It returns false when the query fails or finds no row.
        /// </summary>
        public bool ListKey()
        {
            try
            {
                TQuery TSql = new TQuery(this._Transaccion.Conexion);
                TSql.Selected(new TField("A", "Modulo_Id"));
                TSql.Selected(new TField("A", "Menu_Id"));
                TSql.Selected(new TField("A", "Opcion_Id"));
                TSql.Selected(new TField("A", "Rol_Id"));
                TSql.Selected(new TField("A", "MOxR_Fec_Actualizacion"));
                TSql.From(new TFrom("Seg_Menu_Opciones_x_Rol", "A", true));
                TSql.Where(new TField("A", "Modulo_Id"), OperadoresFiltros.Igual, new TValue(Cols.Modulo_Id));
                TSql.Where(new TField("A", "Menu_Id"), OperadoresFiltros.Igual, new TValue(Cols.Menu_Id));
                TSql.Where(new TField("A", "Opcion_Id"), OperadoresFiltros.Igual, new TValue(Cols.Opcion_Id));
                TSql.Where(new TField("A", "Rol_Id"), OperadoresFiltros.Igual, new TValue(Cols.Rol_Id));

                if (TSql.Open())
                {
                    if (TSql.RowCount > 0)
                    {
                        this._Eof = false;
                        this.Clear();
                        // Record_Load reads Tables[0], so this result has to be the table at that
                        // position once Clear has run.
                        this._Data.Tables.Add(TSql.Data);
                        Record_Load();
                        return true;
                    }
                    else
                    {
                        WELVAVEX.Mensajes.Metodos.Save_Msg(this, "No se encontró el registro", "ListKey");
                        this.MsgError = TSql.MSG_Error;
                        return false;
                    }
                }
                else
                {
                    WELVAVEX.Mensajes.Metodos.Save_Msg(this, TSql.MSG_Error, "ListKey");
                    this.MsgError = TSql.MSG_Error;
                    return false;
                }
            }
            catch (global::System.Exception ex)
            {
                WELVAVEX.Mensajes.Metodos.Save_Msg(this, ex.Message, "ListKey");
                this.MsgError = ex.Message;
                return false;
            }

        }

        /// <summary>
        /// Inserts Cols as a new row; only its four key values are used, and the timestamp comes
        /// from TGetDate instead of Cols.MOxR_Fec_Actualizacion.
        /// </summary>
        public bool Guardar()
        {
            try
            {
                bool Ok = true;
                TInsert TSql = new TInsert(this._Transaccion.Conexion);
                TSql.Table = "Seg_Menu_Opciones_x_Rol";
                TSql.Into("Modulo_Id", new TValue(this.Cols.Modulo_Id));
                TSql.Into("Menu_Id", new TValue(this.Cols.Menu_Id));
                TSql.Into("Opcion_Id", new TValue(this.Cols.Opcion_Id));
                TSql.Into("Rol_Id", new TValue(this.Cols.Rol_Id));
                TSql.Into("MOxR_Fec_Actualizacion", new TGetDate());
                if (!TSql.Execute())
                {
                    WELVAVEX.Mensajes.Metodos.Save_Msg(this, TSql.MSG_Error, "Guardar");
                    this.MsgError = TSql.MSG_Error;
                    Ok = false;
                }
                return Ok;

            }
            catch (global::System.Exception ex)
            {
                WELVAVEX.Mensajes.Metodos.Save_Msg(this, ex.Message, "Guardar");
                this.MsgError = ex.Message;
                return false;
            }

        }

        /// <summary>
        /// Builds the filter from ParamFilter, where Id stands for the role. Any value of zero or
        /// less adds no condition, so Modulo 3 with everything else 0 lists every menu, option and
        /// role of module 3, and all zeros lists the whole table.
        /// </summary>
        public bool Listar(WELVAVEX.AccesoTablas.ParamFilter pParam)
        {
            try
            {

                TQuery TSql = new TQuery(this._Transaccion.Conexion);
                TSql.Selected(new TField("A", "Modulo_Id"));
                TSql.Selected(new TField("A", "Menu_Id"));
                TSql.Selected(new TField("A", "Opcion_Id"));
                TSql.Selected(new TField("A", "Rol_Id"));
                TSql.Selected(new TField("A", "MOxR_Fec_Actualizacion"));
                TSql.From(new TFrom("Seg_Menu_Opciones_x_Rol", "A", true));
                if (pParam.Modulo > 0)
                {
                    TSql.Where(new TField("A", "Modulo_Id"), OperadoresFiltros.Igual, new TValue(pParam.Modulo));
                }
                if (pParam.Menu > 0)
                {
                    TSql.Where(new TField("A", "Menu_Id"), OperadoresFiltros.Igual, new TValue(pParam.Menu));
                }
                if (pParam.Opcion_id > 0)
                {
                    TSql.Where(new TField("A", "Opcion_Id"), OperadoresFiltros.Igual, new TValue(pParam.Opcion_id));
                }
                if (pParam.Id > 0)
                {
                    TSql.Where(new TField("A", "Rol_Id"), OperadoresFiltros.Igual, new TValue(pParam.Id));
                }
                if (TSql.Open())
                {
                    if (TSql.RowCount > 0)
                    {
                        this._Eof = false;
                        this.Clear();
                        this._Data.Tables.Add(TSql.Data);
                        Record_Load_List();
                        return true;

                    }
                    else
                    {
                        // An empty result records no message through Save_Msg, unlike a failed
                        // query, so callers have to tell the two cases apart with MsgError.
                        this.MsgError = "No hay datos por mostrar";
                        return false;
                    }
                }
                else
                {
                    WELVAVEX.Mensajes.Metodos.Save_Msg(this, TSql.MSG_Error, "Listar");
                    this.MsgError = TSql.MSG_Error;
                    return false;
                }
            }
            catch (global::System.Exception ex)
            {
                WELVAVEX.Mensajes.Metodos.Save_Msg(this, ex.Message, "Listar");
                this.MsgError = ex.Message;
                return false;
            }

        }

        /// <summary>
        /// Turns every row of Tables[0] into a record. Record_Col creates a new object for each
        /// row, so the list entries are separate instances.
        /// </summary>
        private void Record_Load_List()
        {
            this.ColsList.Clear();
            foreach (DataRow row in this._Data.Tables[0].Rows)
            {
                TRegSegMenuOpcionesxRol TRows = new TRegSegMenuOpcionesxRol();
                TRows = this.Record_Col(row);
                // ColsList is emptied before the loop, so it holds only the rows of this call.
                this.ColsList.Add(TRows);
            }
        }

        /// <summary>
        /// Fills Cols from the first row of Tables[0]; with a full key there is at most one
        /// matching row.
        /// </summary>
        private void Record_Load()
        {
            this.Cols = new TRegSegMenuOpcionesxRol();
            this.Cols = this.Record_Col(this._Data.Tables[0].Rows[0]);
        }

        /// <summary>
        /// Field&lt;short&gt; needs the key columns to arrive as 16-bit integers. A DBNull or
        /// another type throws InvalidCastException, which the calling public method catches and
        /// turns into a false result.
        /// </summary>
        private TRegSegMenuOpcionesxRol Record_Col(DataRow pItem)
        {
            this.Cols = new TRegSegMenuOpcionesxRol();
            this.Cols.Modulo_Id = pItem.Field<short>("Modulo_Id");
            this.Cols.Menu_Id = pItem.Field<short>("Menu_Id");
            this.Cols.Opcion_Id = pItem.Field<short>("Opcion_Id");
            this.Cols.Rol_Id = pItem.Field<short>("Rol_Id");
            this.Cols.MOxR_Fec_Actualizacion = pItem.Field<DateTime>("MOxR_Fec_Actualizacion");
            return this.Cols;
        }

        /// <summary>
        /// Runs PL_Consecutivo and returns the int in the first column of its first row. It returns
        /// -1 on failure, and the value is not copied into Cols.
        /// </summary>
        public int Next_Identity()
        {
            try
            {
                int Id = -1;

                TStoreProcedure pvSp = new TStoreProcedure(this._Transaccion.Conexion);
                // ResultData makes the procedure return a table, which is read below through
                // pvSp.Data.
                pvSp.ResultData = true;
                pvSp.SpName = "PL_Consecutivo";

                if (pvSp.Execute())
                {
                    // The fixed name lets the check below find and replace a table left by an
                    // earlier call.
                    pvSp.Data.TableName = "Consecutivo";
                    // The result table replaces any earlier one of the same name in the shared data
                    // set, and ListKey and Listar call Clear before adding their own results.
                    if (this._Data.Tables.Contains("Consecutivo"))
                    {
                        this._Data.Tables.Remove("Consecutivo");
                    }
                    this._Data.Tables.Add(pvSp.Data);
                    // A result with no rows throws here, and the catch turns that into -1. A
                    // non-int first column does the same.
                    Id = pvSp.Data.Rows[0].Field<int>(0);
                }
                else
                {
                    // This branch records no message through Save_Msg, unlike the catch below.
                    this.MsgError = pvSp.MSG_Error;
                    Id = -1;
                }
                return Id;

            }
            catch (global::System.Exception ex)
            {
                WELVAVEX.Mensajes.Metodos.Save_Msg(this, ex.Message, "Next_Identity");
                this.MsgError = ex.Message;
                return -1;
            }
        }

    }

}
