/*
 * Maintains the menu-by-role table through a stateful object. Callers put a module, menu and role
 * id into Cols, call one operation, and then read Cols, ColsList or MsgError. Guardar inserts,
 * Modificar rewrites the update date, Eliminar deletes, and ListKey and Listar run the same
 * exact-key query, loading the first row into Cols or every row into ColsList. Query results are
 * stored in the base class's _Data and read back from its first table through Record_Col. Failures
 * are not thrown to the caller: each operation stores the text in MsgError and returns false, or
 * -1 for Next_Identity.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using TRegSegMenuxRol = WELVAVEX.AccesoTablas.TRegSegMenuXRol;

namespace WELVAVEX.Seguridad
{
    using global::WELVAVEX.AccesoTablas;
    using global::WELVAVEX.AccesoDatos;
    using global::System.Data;

    public class TSegMenuxRol : TManagerTable
    {
        /// <summary>
        /// Holds the key values that every operation reads and, after ListKey, the loaded row.
        /// Record_Col also replaces it for each row it maps.
        /// </summary>
        public TRegSegMenuxRol Cols { get; set; }
        /// <summary>
        /// Filled by Listar. It keeps its earlier contents when a query fails or returns no rows.
        /// </summary>
        public List<TRegSegMenuxRol> ColsList { get; set; }

        public TSegMenuxRol(Acceso_Generico pConexion) : base(pConexion)
        {
            Cols = new TRegSegMenuxRol
                {
                };
            ColsList = new List<TRegSegMenuxRol>();

            // Only failure paths write MsgError, so a later successful call leaves any earlier
            // message in place.
            MsgError = "";
        }

        /// <summary>
        /// Sets the update date of the row whose three ids match Cols to Cols.Fec_Actualizacion,
        /// which is the caller's value, unlike Guardar.
        /// </summary>
        public bool Modificar()
        {
            try
            {
                bool flag = true;
                TUpdate v = new TUpdate(_Transaccion.Conexion);
                v.Table = Seg_Menu_x_Rol._NombreTabla;
                v.SetValue(Seg_Menu_x_Rol.MxR_Fec_Actualizacion, new TValue(Cols.Fec_Actualizacion));
                v.Where(new TField(Seg_Menu_x_Rol.Modulo_Id), OperadoresFiltros.Igual, new TValue(Cols.Modulo_Id));
                v.Where(new TField(Seg_Menu_x_Rol.Menu_Id), OperadoresFiltros.Igual, new TValue(Cols.Menu_Id));
                v.Where(new TField(Seg_Menu_x_Rol.Rol_Id), OperadoresFiltros.Igual, new TValue(Cols.Rol_Id));
                if (!v.Execute())
                {
                    Mensajes.Metodos.Save_Msg(this, v.MSG_Error, "Modificar");
                    MsgError = v.MSG_Error;
                    flag = false;
                }
                return flag;
            }
            catch (Exception ex) { Mensajes.Metodos.Save_Msg(this, ex.Message, "Modificar"); MsgError = ex.Message; return false; }
        }

        /// <summary>
        /// Deletes the rows whose Modulo_Id, Menu_Id and Rol_Id equal those in Cols. Zero is
        /// compared like any other value, so zero ids match only rows stored with zero.
        /// </summary>
        public bool Eliminar()
        {
            try
            {
                bool flag = true;
                TDelete v = new TDelete(_Transaccion.Conexion);
                v.Table = Seg_Menu_x_Rol._NombreTabla;
                v.Where(new TField(Seg_Menu_x_Rol.Modulo_Id), OperadoresFiltros.Igual, new TValue(Cols.Modulo_Id));
                v.Where(new TField(Seg_Menu_x_Rol.Menu_Id), OperadoresFiltros.Igual, new TValue(Cols.Menu_Id));
                v.Where(new TField(Seg_Menu_x_Rol.Rol_Id), OperadoresFiltros.Igual, new TValue(Cols.Rol_Id));
                if (!v.Execute())
                {
                    Mensajes.Metodos.Save_Msg(this, v.MSG_Error, "Eliminar");
                    MsgError = v.MSG_Error;
                    flag = false;

                }
                return flag;
            }
            catch (Exception ex) { Mensajes.Metodos.Save_Msg(this, ex.Message, "Eliminar"); MsgError = ex.Message; return false; }
        }

        /// <summary>
        /// Loads into Cols the first row whose three ids equal those in Cols. Returns false when
        /// nothing matches or when the query fails.
        /// </summary>
        public bool ListKey()
        {
            try
            {
                TRegSegMenuxRol kReg = new TRegSegMenuxRol();

                TQuery v = new TQuery(_Transaccion.Conexion);
                v.Selected(new TField("A", Seg_Menu_x_Rol.Modulo_Id));
                v.Selected(new TField("A", Seg_Menu_x_Rol.Menu_Id));
                v.Selected(new TField("A", Seg_Menu_x_Rol.Rol_Id));
                v.Selected(new TField("A", Seg_Menu_x_Rol.MxR_Fec_Actualizacion));
                v.From( new TFrom(Seg_Menu_x_Rol._NombreTabla, "A", true));
                v.Where(new TField("A", Seg_Menu_x_Rol.Modulo_Id), OperadoresFiltros.Igual, new TValue(Cols.Modulo_Id));
                v.Where(new TField("A", Seg_Menu_x_Rol.Menu_Id), OperadoresFiltros.Igual, new TValue(Cols.Menu_Id));
                v.Where(new TField("A", Seg_Menu_x_Rol.Rol_Id), OperadoresFiltros.Igual, new TValue(Cols.Rol_Id));

                if (v.Open())
                {
                    if (v.RowCount > 0)
                    {
                        _Eof = false;

                        // Record_Load reads _Data.Tables[0], so Clear runs before the query table
                        // is added, which makes that table the first one.
                        Clear();
                        _Data.Tables.Add(v.Data);

                        Record_Load();
                        return true;
                    }
                    else
                    {
                        // When no row matches, Save_Msg receives the not-found text while MsgError
                        // receives the query's own message.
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
        /// The update date comes from the server's clock, and any value in
        /// Cols.Fec_Actualizacion is ignored.
        /// </summary>
        public bool Guardar()
        {
            try
            {
                bool flag = true;
                TInsert v = new TInsert(_Transaccion.Conexion);
                v.Table = Seg_Menu_x_Rol._NombreTabla;
                v.Into(Seg_Menu_x_Rol.Modulo_Id, new TValue(Cols.Modulo_Id));
                v.Into(Seg_Menu_x_Rol.Menu_Id, new TValue(Cols.Menu_Id));
                v.Into(Seg_Menu_x_Rol.Rol_Id, new TValue(Cols.Rol_Id));
                v.Into(Seg_Menu_x_Rol.MxR_Fec_Actualizacion, new TGetDate());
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
        /// Runs the same exact-key query as ListKey but maps every returned row into ColsList.
        /// </summary>
        public bool Listar()
        {
            try
            {
                List<TRegSegMenuxRol> listaReg = new List<TRegSegMenuxRol>();

                TQuery v = new TQuery(_Transaccion.Conexion);
                v.Selected(new TField("A", Seg_Menu_x_Rol.Modulo_Id));
                v.Selected(new TField("A", Seg_Menu_x_Rol.Menu_Id));
                v.Selected(new TField("A", Seg_Menu_x_Rol.Rol_Id));
                v.Selected(new TField("A", Seg_Menu_x_Rol.MxR_Fec_Actualizacion));
                v.From(new TFrom(Seg_Menu_x_Rol._NombreTabla, "A", true));
                v.Where(new TField("A", Seg_Menu_x_Rol.Modulo_Id), OperadoresFiltros.Igual, new TValue(Cols.Modulo_Id));
                v.Where(new TField("A", Seg_Menu_x_Rol.Menu_Id), OperadoresFiltros.Igual, new TValue(Cols.Menu_Id));
                v.Where(new TField("A", Seg_Menu_x_Rol.Rol_Id), OperadoresFiltros.Igual, new TValue(Cols.Rol_Id));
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

                    // An empty result sets MsgError without calling Save_Msg and leaves ColsList
                    // and _Data unchanged.
                    MsgError = "No hay datos por mostrar";
                    return false;

                }
                else
                {
                    Mensajes.Metodos.Save_Msg(this, v.MSG_Error, "Listar");
                    MsgError = v.MSG_Error;
                    return false;
                }
            }
            catch (Exception ex) { Mensajes.Metodos.Save_Msg(this, ex.Message, "Listar"); MsgError = ex.Message; return false; }
        }

        /// <summary>
        /// Clears ColsList and adds one record per row. Because Record_Col assigns each record to
        /// Cols, Cols ends up holding the last row's record.
        /// </summary>
        private void Record_Load_List()
        {
            ColsList.Clear();
            foreach (DataRow dr in _Data.Tables[0].Rows)
            {
                TRegSegMenuxRol row = new TRegSegMenuxRol();
                row = Record_Col(dr);
                ColsList.Add(row);
            }
        }

        private void Record_Load()
        {
            Cols = new TRegSegMenuxRol();
            Cols = Record_Col(_Data.Tables[0].Rows[0]);
        }

        /// <summary>
        /// Maps a row to a new record and also stores that record in Cols. Every id column is read
        /// as Int16 and the date as DateTime, so a different column type or a null makes
        /// Field&lt;T&gt; throw.
        /// </summary>
        private TRegSegMenuxRol Record_Col(DataRow pItem)
        {
            Cols = new TRegSegMenuxRol();
            Cols.Modulo_Id = pItem.Field<Int16>(Seg_Menu_x_Rol.Modulo_Id);
            Cols.Menu_Id = pItem.Field<Int16>(Seg_Menu_x_Rol.Menu_Id);
            Cols.Rol_Id = pItem.Field<Int16>(Seg_Menu_x_Rol.Rol_Id);
            Cols.Fec_Actualizacion = pItem.Field<DateTime>(Seg_Menu_x_Rol.MxR_Fec_Actualizacion);

            return Cols;
        }

        /// <summary>
        /// Calls the PL_Consecutivo stored procedure and returns the int in the first column of its
        /// first row, or -1 on failure.
        /// </summary>
        public int Next_Identity()
        {
            try
            {
                int id = -1;
                TStoreProcedure varTSp = new TStoreProcedure(_Transaccion.Conexion);
                varTSp.ResultData = true;
                varTSp.SpName = "PL_Consecutivo";

                if (varTSp.Execute())
                {
                    // Naming the table lets a repeated call remove the previous copy first,
                    // because adding a second table with the same name to a DataSet throws.
                    varTSp.Data.TableName = "Consecutivo";
                    if (_Data.Tables.Contains("Consecutivo"))
                        _Data.Tables.Remove("Consecutivo");
                    _Data.Tables.Add(varTSp.Data);
                    // If the procedure returns no rows, Rows[0] throws and the catch returns -1.
                    // The first column must hold an int for Field<int>.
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
