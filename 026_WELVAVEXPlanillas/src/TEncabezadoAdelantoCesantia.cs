/*
 * Reads and writes rows of the Pl_Encabezado_AdelantoCesantia table through the connection held by
 * the TManagerTable base. Cols carries the keys and values a caller sets before a call, and it
 * receives a single loaded row afterwards. Insert, update and delete calls build a TInsert,
 * TUpdate or TDelete from Cols and return false with MsgError set when Execute fails. Read calls
 * store the query table in _Data and turn rows into records through Record_Col: the key lookups
 * fill Cols from the first row, and Listar fills ColsList from every row. Each catch block logs
 * the exception through Metodos.Save_Msg and returns false, or -1 for Next_Identity, instead of
 * throwing.
 */
using WELVAVEX.AccesoTablas;
using WELVAVEX.Mensajes;
using WELVAVEX.Planillas;
using System;
using System.Collections.Generic;
using System.Data;

namespace WELVAVEX.Planillas
{
    public class TEncabezadoAdelantoCesantia : TManagerTable
    {
        /// <summary>
        /// Holds the values a caller sets before a read or write, and the loaded row after ListKey
        /// or LisKeyFecha succeeds. Record_Col also replaces it for every row it converts.
        /// </summary>
        public TRegEncabezadoAdelantoCesantia Cols { get; set; }
        /// <summary>
        /// Filled by Listar with one record per returned row, and emptied at the start of each
        /// Listar call.
        /// </summary>
        public List<TRegEncabezadoAdelantoCesantia> ColsList { get; set; }

        public TEncabezadoAdelantoCesantia(Acceso_Generico pConexion) : base(pConexion)
        {
            Cols = new TRegEncabezadoAdelantoCesantia();
            ColsList = new List<TRegEncabezadoAdelantoCesantia>();
            MsgError = "";
        }

        /// <summary>
        /// Updates the row whose Id equals Cols.Id and rewrites every other column from Cols. The
        /// exception is Usuario_Fecha_Actualiza, which is set by TGetDate, so
        /// Cols.Usuario_Fecha_Actualiza is not written. Returns false with MsgError set when
        /// Execute fails or throws.
        /// </summary>
        public bool Modificar()
        {
            try
            {
                bool Fg_Ok = true;
                TUpdate Updt = new TUpdate(_Transaccion.Conexion);
                Updt.Table = "Pl_Encabezado_AdelantoCesantia";
                Updt.SetValue("Empresa", new TValue(Cols.Empresa));
                Updt.SetValue("Fecha_Ejecucion", new TValue(Cols.Fecha_Ejecucion));
                Updt.SetValue("Estado", new TValue(Cols.Estado));
                Updt.SetValue("TipoPlanilla", new TValue(Cols.TipoPlanilla));
                Updt.SetValue("Usuario_Modifica", new TValue(Cols.Usuario_Modifica));
                Updt.SetValue("Usuario_Fecha_Actualiza", new TGetDate());
                Updt.Where(new TField("Id"), OperadoresFiltros.Igual, new TValue(Cols.Id));
                if (!Updt.Execute())
                {
                    Metodos.Save_Msg(this, Updt.MSG_Error, "Modificar");
                    MsgError = Updt.MSG_Error;
                    Fg_Ok = false;
                }

                return (Fg_Ok);
            }
            catch (Exception ex)
            {
                Metodos.Save_Msg(this, ex.Message, "Modificar");
                MsgError = ex.Message;
                return (false);
            }
        }


        /// <summary>
        /// Changes only Estado and the user audit columns, on every row that matches Cols.Empresa,
        /// Cols.TipoPlanilla and Cols.Fecha_Ejecucion together, and Id plays no part. For example,
        /// Empresa 3 with TipoPlanilla 2 and one date updates all headers that share those three
        /// values in a single call.
        /// </summary>
        public bool ModificarporFecha()
        {
            try
            {
                bool Fg_Ok = true;
                TUpdate Updt = new TUpdate(_Transaccion.Conexion);
                Updt.Table = "Pl_Encabezado_AdelantoCesantia";
                Updt.SetValue("Estado", new TValue(Cols.Estado));
                Updt.SetValue("Usuario_Modifica", new TValue(Cols.Usuario_Modifica));
                Updt.SetValue("Usuario_Fecha_Actualiza", new TGetDate());
                Updt.Where(new TField("Empresa"), OperadoresFiltros.Igual, new TValue(Cols.Empresa));
                Updt.Where(new TField("TipoPlanilla"), OperadoresFiltros.Igual, new TValue(Cols.TipoPlanilla));
                Updt.Where(new TField("Fecha_Ejecucion"),OperadoresFiltros.Igual, new TValue(Cols.Fecha_Ejecucion));
                if (!Updt.Execute())
                {
                    Metodos.Save_Msg(this, Updt.MSG_Error, "Modificar");
                    MsgError = Updt.MSG_Error;
                    Fg_Ok = false;
                }

                return (Fg_Ok);
            }
            catch (Exception ex)
            {
                Metodos.Save_Msg(this, ex.Message, "Modificar");
                MsgError = ex.Message;
                return (false);
            }
        }

        /// <summary>
        /// Deletes by Cols.Id alone, so only Id needs to be set before the call.
        /// </summary>
        public bool Eliminar()
        {
            try
            {
                bool Fg_Ok = true;
                TDelete Dte = new TDelete(_Transaccion.Conexion);
                Dte.Table = "Pl_Encabezado_AdelantoCesantia";
                Dte.Where(new TField("Id"), OperadoresFiltros.Igual, new TValue(Cols.Id));
                if (!Dte.Execute())
                {
                    Metodos.Save_Msg(this, Dte.MSG_Error, "Eliminar");
                    MsgError = Dte.MSG_Error;
                    Fg_Ok = false;
                }

                return (Fg_Ok);
            }
            catch (Exception ex)
            {
                Metodos.Save_Msg(this, ex.Message, "Eliminar");
                MsgError = ex.Message;
                return (false);
            }
        }

        /// <summary>
        /// Looks up one header by Cols.Id. On success the result table goes into _Data and Cols is
        /// replaced by the first row. When no row matches it returns false, and Cols keeps the
        /// values the caller set.
        /// </summary>
        public bool ListKey()
        {
            try
            {
                TRegEncabezadoAdelantoCesantia Row = new TRegEncabezadoAdelantoCesantia();
                TQuery Sql = new TQuery(_Transaccion.Conexion);
                Sql.Selected(new TField("A", "Id"));
                Sql.Selected(new TField("A", "Empresa"));
                Sql.Selected(new TField("A", "Fecha_Ejecucion"));
                Sql.Selected(new TField("A", "Estado"));
                Sql.Selected(new TField("A", "TipoPlanilla"));
                Sql.Selected(new TField("A", "Usuario_Modifica"));
                Sql.Selected(new TField("A", "Usuario_Fecha_Actualiza"));
                Sql.From(new TFrom("Pl_Encabezado_AdelantoCesantia", "A", true));
                Sql.Where(new TField("A", "Id"), OperadoresFiltros.Igual, new TValue(Cols.Id));
                if (Sql.Open())
                {
                    if (Sql.RowCount > 0)
                    {
                        _Eof = false;
                        // The query's table is added to _Data before Record_Load runs, because
                        // Record_Load reads the first row of _Data.Tables[0].
                        Clear();
                        _Data.Tables.Add(Sql.Data);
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
                    return (false);
                }
            }
            catch (Exception ex)
            {
                Metodos.Save_Msg(this, ex.Message, "ListKey");
                MsgError = ex.Message;
                return (false);
            }
        }


        /// <summary>
        /// Works like ListKey but is keyed by Empresa, TipoPlanilla and Fecha_Ejecucion from Cols.
        /// When several headers share those values, only the first returned row ends up in Cols.
        /// </summary>
        public bool LisKeyFecha()
        {
            try
            {
                TRegEncabezadoAdelantoCesantia Row = new TRegEncabezadoAdelantoCesantia();
                TQuery Sql = new TQuery(_Transaccion.Conexion);
                Sql.Selected(new TField("A", "Id"));
                Sql.Selected(new TField("A", "Empresa"));
                Sql.Selected(new TField("A", "Fecha_Ejecucion"));
                Sql.Selected(new TField("A", "Estado"));
                Sql.Selected(new TField("A", "TipoPlanilla"));
                Sql.Selected(new TField("A", "Usuario_Modifica"));
                Sql.Selected(new TField("A", "Usuario_Fecha_Actualiza"));
                Sql.From(new TFrom("Pl_Encabezado_AdelantoCesantia", "A", true));
                Sql.Where(new TField("A", "Empresa"), OperadoresFiltros.Igual, new TValue(Cols.Empresa));
                Sql.Where(new TField("TipoPlanilla"), OperadoresFiltros.Igual, new TValue(Cols.TipoPlanilla));
                Sql.Where(new TField("A", "Fecha_Ejecucion"), OperadoresFiltros.Igual, new TValue(Cols.Fecha_Ejecucion));
                if (Sql.Open())
                {
                    if (Sql.RowCount > 0)
                    {
                        _Eof = false;
                        Clear();
                        _Data.Tables.Add(Sql.Data);
                        Record_Load();
                        return true;
                    }
                    else
                    {

                        Metodos.Save_Msg(this, "No se encontró el registro", "ListKeyFecha");
                        MsgError = Sql.MSG_Error;
                        return false;
                    }
                }
                else
                {
                    Metodos.Save_Msg(this, Sql.MSG_Error, "ListKeyFecha");
                    MsgError = Sql.MSG_Error;
                    return (false);
                }
            }
            catch (Exception ex)
            {
                Metodos.Save_Msg(this, ex.Message, "ListKeyFecha");
                MsgError = ex.Message;
                return (false);
            }
        }

        /// <summary>
        /// Inserts a new header with Cols.Id exactly as given, so the caller must set an unused Id
        /// first, for example from Next_Identity, because this method does not assign one.
        /// Usuario_Fecha_Actualiza comes from TGetDate, not from Cols.
        /// </summary>
        public bool Guardar()
        {
            try
            {
                bool Fg_Ok = true;
                TInsert Ist = new TInsert(_Transaccion.Conexion);
                Ist.Table = "Pl_Encabezado_AdelantoCesantia";
                Ist.Into("Id", new TValue(Cols.Id));
                Ist.Into("Empresa", new TValue(Cols.Empresa));
                Ist.Into("Fecha_Ejecucion", new TValue(Cols.Fecha_Ejecucion));
                Ist.Into("Estado", new TValue(Cols.Estado));
                Ist.Into("TipoPlanilla", new TValue(Cols.TipoPlanilla));
                Ist.Into("Usuario_Modifica", new TValue(Cols.Usuario_Modifica));
                Ist.Into("Usuario_Fecha_Actualiza", new TGetDate());
                if (!Ist.Execute())
                {
                    Metodos.Save_Msg(this, Ist.MSG_Error, "Guardar");
                    MsgError = Ist.MSG_Error;
                    Fg_Ok = false;
                }

                return (Fg_Ok);
            }
            catch (Exception ex)
            {
                Metodos.Save_Msg(this, ex.Message, "Guardar");
                MsgError = ex.Message;
                return (false);
            }
        }

        /// <summary>
        /// Adds one filter for each ParamFilter field that is set, where a value of zero or less
        /// and the date 1900-01-01 both mean no filter. For example, Id 0, Empresa 3, Fecha
        /// 1900-01-01, Estado empty and TipoPlanilla 2 add conditions only on Empresa and
        /// TipoPlanilla. With every field unset, all headers are read.
        /// </summary>
        public bool Listar(ParamFilter pParam)
        {
            try
            {
                List<TRegEncabezadoAdelantoCesantia> Lista = new List<TRegEncabezadoAdelantoCesantia>();
                ColsList.Clear();

                TQuery Sql = new TQuery(_Transaccion.Conexion);
                Sql.Selected(new TField("A", "Id"));
                Sql.Selected(new TField("A", "Empresa"));
                Sql.Selected(new TField("A", "Fecha_Ejecucion"));
                Sql.Selected(new TField("A", "Estado"));
                Sql.Selected(new TField("A", "TipoPlanilla"));
                Sql.Selected(new TField("A", "Usuario_Modifica"));
                Sql.Selected(new TField("A", "Usuario_Fecha_Actualiza"));

                Sql.From(new TFrom("Pl_Encabezado_AdelantoCesantia", "A", true));
                if (pParam.Id > 0)
                {
                    Sql.Where(new TField("A", "Id"), OperadoresFiltros.Igual, new TValue(pParam.Id));
                }

                if (pParam.Empresa > 0)
                {
                    Sql.Where(new TField("A", "Empresa"), OperadoresFiltros.Igual, new TValue(pParam.Empresa));
                }

                // 1900-01-01 is the only date treated as unset. Any other date, DateTime.MinValue
                // included, adds an exact-match filter on Fecha_Ejecucion.
                if (pParam.Fecha != (new DateTime(1900, 1, 1)))
                {
                    Sql.Where(new TField("A", "Fecha_Ejecucion"), OperadoresFiltros.Igual, new TValue(pParam.Fecha));
                }

                // A null or empty Estado applies no state filter.
                if (pParam.Estado != null && pParam.Estado != "")
                {
                    Sql.Where(new TField("A", "Estado"), OperadoresFiltros.Igual, new TValue(pParam.Estado));
                }

                if (pParam.TipoPlanilla > 0)
                {
                    Sql.Where(new TField("A", "TipoPlanilla"), OperadoresFiltros.Igual, new TValue(pParam.TipoPlanilla));
                }

                if (Sql.Open())
                {
                    if (Sql.RowCount > 0)
                    {
                        _Eof = false;
                        Clear();
                        _Data.Tables.Add(Sql.Data);
                        // ColsList was emptied at the start of Listar, so it holds only this
                        // call's results.
                        Record_Load_List();
                        return true;
                    }
                    else
                    {
                        // An empty result sets MsgError without a Save_Msg entry, unlike a query
                        // failure, and ColsList stays empty.
                        MsgError = "No hay datos por mostrar";
                        return false;
                    }
                }
                else
                {
                    Metodos.Save_Msg(this, Sql.MSG_Error, "Listar");
                    MsgError = Sql.MSG_Error;
                    return (false);
                }
            }
            catch (Exception ex)
            {
                Metodos.Save_Msg(this, ex.Message, "Listar");
                MsgError = ex.Message;
                return (false);
            }
        }
        /// <summary>
        /// Converts each row of the first table in _Data and appends it to ColsList. Because
        /// Record_Col also assigns Cols, Cols ends up holding the last row.
        /// </summary>
        private void Record_Load_List()
        {
            foreach (DataRow Item in _Data.Tables[0].Rows)
            {
                TRegEncabezadoAdelantoCesantia Reg = new TRegEncabezadoAdelantoCesantia();
                Reg = Record_Col(Item);
                ColsList.Add(Reg);
            }
        }

        /// <summary>
        /// Reads row 0 only. Its callers run it only after checking RowCount &gt; 0; with no rows,
        /// Rows[0] would throw.
        /// </summary>
        private void Record_Load()
        {
            Cols = new TRegEncabezadoAdelantoCesantia();
            Cols = Record_Col(_Data.Tables[0].Rows[0]);
        }

        /// <summary>
        /// Copies the seven columns into a new record, which is stored in Cols and also returned.
        /// Field&lt;int&gt; and Field&lt;DateTime&gt; throw when the column holds DBNull, and the
        /// calling method's catch turns that into a false result. The string columns come back as
        /// null instead.
        /// </summary>
        private TRegEncabezadoAdelantoCesantia Record_Col(DataRow pItem)
        {
            Cols = new TRegEncabezadoAdelantoCesantia();
            Cols.Id = pItem.Field<int>("Id");
            Cols.Empresa = pItem.Field<int>("Empresa");
            Cols.Fecha_Ejecucion = pItem.Field<DateTime>("Fecha_Ejecucion");
            Cols.Estado = pItem.Field<string>("Estado");
            Cols.TipoPlanilla = pItem.Field<int>("TipoPlanilla");
            Cols.Usuario_Modifica = pItem.Field<string>("Usuario_Modifica");
            Cols.Usuario_Fecha_Actualiza = pItem.Field<DateTime>("Usuario_Fecha_Actualiza");
            return(Cols);
        }

        /// <summary>
        /// Runs the PL_Consecutivo procedure and returns the first column of its first row as the
        /// next number, or -1 with MsgError set on failure. The result table stays in _Data under
        /// the name Consecutivo.
        /// </summary>
        public int Next_Identity()
        {
            try
            {
                int Identity = -1;
                TStoreProcedure sql = new TStoreProcedure(_Transaccion.Conexion);
                sql.ResultData = true;
                sql.SpName = "PL_Consecutivo";
                if (sql.Execute())
                {
                    sql.Data.TableName = "Consecutivo";
                    // DataSet.Tables.Add throws when a table with the same name already exists, so
                    // a Consecutivo table left by an earlier call is removed first.
                    if (_Data.Tables.Contains("Consecutivo"))
                        _Data.Tables.Remove("Consecutivo");
                    _Data.Tables.Add(sql.Data);
                    // If the procedure returns no rows, Rows[0] throws and the catch returns -1.
                    Identity = sql.Data.Rows[0].Field<int>(0);
                }
                else
                {
                    // This failure path sets MsgError but makes no Save_Msg entry.
                    MsgError = sql.MSG_Error;
                    Identity = -1;
                }

                return Identity;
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
