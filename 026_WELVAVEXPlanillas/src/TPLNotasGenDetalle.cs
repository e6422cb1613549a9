/*
 * Reads and writes rows of the Pl_NotasGenDetalle table through query builders bound to the
 * inherited transaction connection. The write methods (Guardar, Modificar, EliminarLinea and
 * Eliminar) take every key and value from Cols, so Cols must be filled before calling them. Each
 * of them returns false on failure, leaves the reason in MsgError and logs it through
 * Metodos.Save_Msg. The read methods put the query result into the inherited _Data set and copy
 * its rows back into Cols (ListKey) or ColsList (Listar) through the private Record_* helpers.
 * Next_Identity fetches a number from a stored procedure and also keeps its result table in _Data.
 */
namespace WELVAVEX.Planillas
{
    using System;
    using System.Collections.Generic;
    using System.Data;
    using System.Data.SqlClient;
    using WELVAVEX.AccesoDatos;
    using WELVAVEX.AccesoTablas;
    using WELVAVEX.Comunicaciones;
    using WELVAVEX.Mensajes;

    public class TPLNotasGenDetalle : TManagerTable
    {
        /// <summary>
        /// Holds the current record: it is the input for every write and key lookup and the output
        /// of ListKey. Record_Col also reassigns it, so after Listar it holds the last row read
        /// rather than what the caller put there.
        /// </summary>
        public TRegPLNotasGenDetalle Cols{ get; set; }

        /// <summary>
        /// Filled only by Listar. A Listar call that finds rows empties and refills it; a call that
        /// finds none leaves the earlier contents in place.
        /// </summary>
        public List<TRegPLNotasGenDetalle> ColsList{ get; set; }

        /// <summary>
        /// Starts with an empty record and an empty list, so Cols and ColsList are not null right
        /// after construction.
        /// </summary>
        public TPLNotasGenDetalle(Acceso_Generico pConexion) : base(pConexion)
        {
            this.Cols = new TRegPLNotasGenDetalle();
            this.ColsList = new List<TRegPLNotasGenDetalle>();
            this.MsgError = "";
        }
        /// <summary>
        /// Updates the detail line identified by the six key columns Empresa, Empleado,
        /// TipoPlanilla, NumNomina, TipoNota and Linea. The key columns are not in the SET list, so
        /// this method cannot move a line to another key.
        /// </summary>
        public bool Modificar()
        {
            try
            {
                bool res = true;
                TUpdate pM = new TUpdate(base._Transaccion.Conexion);
                pM.Table = "Pl_NotasGenDetalle";
                pM.SetValue("CtaContable", new TValue(Cols.CtaContable));
                pM.SetValue("Descripcion", new TValue(Cols.Descripcion));
                pM.SetValue("Credito", new TValue(Cols.Credito));
                pM.SetValue("Monto", new TValue(Cols.Monto));
                pM.SetValue("Centro_Costo", new TValue(Cols.Centro_Costo));
                pM.SetValue("Centro_Costo2", new TValue(Cols.Centro_Costo2));
                pM.SetValue("Centro_Costo3", new TValue(Cols.Centro_Costo3));
                pM.SetValue("Centro_Costo4", new TValue(Cols.Centro_Costo4));
                pM.SetValue("Centro_Costo5", new TValue(Cols.Centro_Costo5));
                pM.Where(new TField("Empresa"), OperadoresFiltros.Igual, new TValue(Cols.Empresa));
                pM.Where(new TField("Empleado"), OperadoresFiltros.Igual, new TValue(Cols.Empleado));
                pM.Where(new TField("TipoPlanilla"), OperadoresFiltros.Igual, new TValue(Cols.TipoPlanilla));
                pM.Where(new TField("NumNomina"), OperadoresFiltros.Igual, new TValue(Cols.NumNomina));
                pM.Where(new TField("TipoNota"), OperadoresFiltros.Igual, new TValue(Cols.TipoNota));
                pM.Where(new TField("Linea"), OperadoresFiltros.Igual, new TValue(Cols.Linea));
                // A failed execute and a thrown exception end the same way: the message is logged,
                // MsgError is set and false is returned.
                if (!pM.Execute())
                {
                    Metodos.Save_Msg(this, pM.MSG_Error, "Modificar");
                    MsgError = pM.MSG_Error;
                    res = false;
                }
                return res;
            }
            catch (Exception er)
            {
                Metodos.Save_Msg(this, er.Message, "Modificar");
                MsgError = er.Message;
                return false;
            }
        }

        /// <summary>
        /// Deletes exactly one line, because the WHERE uses all six key columns including Linea.
        /// </summary>
        public bool EliminarLinea()
        {
            try
            {
                bool res = true;
                TDelete pM = new TDelete(base._Transaccion.Conexion);
                pM.Table = "Pl_NotasGenDetalle";
                pM.Where(new TField("Empresa"), OperadoresFiltros.Igual, new TValue(Cols.Empresa));
                pM.Where(new TField("Empleado"), OperadoresFiltros.Igual, new TValue(Cols.Empleado));
                pM.Where(new TField("TipoPlanilla"), OperadoresFiltros.Igual, new TValue(Cols.TipoPlanilla));
                pM.Where(new TField("NumNomina"), OperadoresFiltros.Igual, new TValue(Cols.NumNomina));
                pM.Where(new TField("TipoNota"), OperadoresFiltros.Igual, new TValue(Cols.TipoNota));
                pM.Where(new TField("Linea"), OperadoresFiltros.Igual, new TValue(Cols.Linea));
                if (!pM.Execute())
                {
                    Metodos.Save_Msg(this, pM.MSG_Error, "Eliminar");
                    MsgError = pM.MSG_Error;
                    res = false;
                }
                return res;
            }
            catch (Exception er)
            {
                Metodos.Save_Msg(this, er.Message, "Eliminar");
                MsgError = er.Message;
                return false;
            }
        }

        /// <summary>
        /// Deletes every line of a note. Unlike EliminarLinea, the WHERE stops at TipoNota, so all
        /// Linea values under that Empresa, Empleado, TipoPlanilla, NumNomina and TipoNota are
        /// removed at once.
        /// </summary>
        public bool Eliminar()
        {
            try
            {
                bool res = true;
                TDelete pM = new TDelete(base._Transaccion.Conexion);
                pM.Table = "Pl_NotasGenDetalle";
                pM.Where(new TField("Empresa"), OperadoresFiltros.Igual, new TValue(Cols.Empresa));
                pM.Where(new TField("Empleado"), OperadoresFiltros.Igual, new TValue(Cols.Empleado));
                pM.Where(new TField("TipoPlanilla"), OperadoresFiltros.Igual, new TValue(Cols.TipoPlanilla));
                pM.Where(new TField("NumNomina"), OperadoresFiltros.Igual, new TValue(Cols.NumNomina));
                pM.Where(new TField("TipoNota"), OperadoresFiltros.Igual, new TValue(Cols.TipoNota));
                if (!pM.Execute())
                {
                    Metodos.Save_Msg(this, pM.MSG_Error, "Eliminar");
                    MsgError = pM.MSG_Error;
                    res = false;
                }
                return res;
            }
            catch (Exception er)
            {
                Metodos.Save_Msg(this, er.Message, "Eliminar");
                MsgError = er.Message;
                return false;
            }
        }

        /// <summary>
        /// Loads the line matching all six key fields of Cols and replaces Cols with the row read
        /// back from the database. Returns false when no row matches or the query fails.
        /// </summary>
        public bool ListKey()
        {
            try
            {
                TRegPLNotasGenDetalle pdata_reg = new TRegPLNotasGenDetalle();
                TQuery pQ = new TQuery(base._Transaccion.Conexion);
                pQ.Selected(new TField("A", "Empresa"));
                pQ.Selected(new TField("A", "Empleado"));
                pQ.Selected(new TField("A", "TipoPlanilla"));
                pQ.Selected(new TField("A", "NumNomina"));
                pQ.Selected(new TField("A", "TipoNota"));
                pQ.Selected(new TField("A", "Linea"));
                pQ.Selected(new TField("A", "CtaContable"));
                pQ.Selected(new TField("A", "Descripcion"));
                pQ.Selected(new TField("A", "Credito"));
                pQ.Selected(new TField("A", "Monto"));
                pQ.Selected(new TField("A", "Centro_Costo"));
                pQ.Selected(new TField("A", "Centro_Costo2"));
                pQ.Selected(new TField("A", "Centro_Costo3"));
                pQ.Selected(new TField("A", "Centro_Costo4"));
                pQ.Selected(new TField("A", "Centro_Costo5"));
                pQ.From(new TFrom("Pl_NotasGenDetalle", "A", true));
                pQ.Where(new TField("A", "Empresa"), OperadoresFiltros.Igual, new TValue(Cols.Empresa));
                pQ.Where(new TField("A", "Empleado"), OperadoresFiltros.Igual, new TValue(Cols.Empleado));
                pQ.Where(new TField("A", "TipoPlanilla"), OperadoresFiltros.Igual, new TValue(Cols.TipoPlanilla));
                pQ.Where(new TField("A", "NumNomina"), OperadoresFiltros.Igual, new TValue(Cols.NumNomina));
                pQ.Where(new TField("A", "TipoNota"), OperadoresFiltros.Igual, new TValue(Cols.TipoNota));
                pQ.Where(new TField("A", "Linea"), OperadoresFiltros.Igual, new TValue(Cols.Linea));
                if (pQ.Open())
                {
                    // Record_Load reads only Rows[0], so if several rows came back only the first
                    // would reach Cols.
                    if (pQ.RowCount > 0)
                    {
                        // Record_Load reads _Data.Tables[0], where it expects the table added
                        // below.
                        _Eof = false;
                        Clear();
                        _Data.Tables.Add(pQ.Data);
                        Record_Load();
                        return true;
                    }
                    else
                    {
                        Metodos.Save_Msg(this, "No se encontró el registro", "ListKey");
                        MsgError = pQ.MSG_Error;
                        return false;
                    }
                }
                else
                {
                    Metodos.Save_Msg(this, pQ.MSG_Error, "ListKey");
                    MsgError = pQ.MSG_Error;
                    return false;
                }

            }
            catch (Exception er)
            {
                Metodos.Save_Msg(this, er.Message, "ListKey");
                MsgError = er.Message;
                return false;
            }
        }

        /// <summary>
        /// Inserts a new line with all fifteen columns taken from Cols, Linea included. The caller
        /// must supply the line number; none is generated here.
        /// </summary>
        public bool Guardar()
        {
            try
            {
                bool res = true;
                TInsert pM = new TInsert(base._Transaccion.Conexion);
                pM.Table = "Pl_NotasGenDetalle";
                pM.Into("Empresa", new TValue(Cols.Empresa));
                pM.Into("Empleado", new TValue(Cols.Empleado));
                pM.Into("TipoPlanilla", new TValue(Cols.TipoPlanilla));
                pM.Into("NumNomina", new TValue(Cols.NumNomina));
                pM.Into("TipoNota", new TValue(Cols.TipoNota));
                pM.Into("Linea", new TValue(Cols.Linea));
                pM.Into("CtaContable", new TValue(Cols.CtaContable));
                pM.Into("Descripcion", new TValue(Cols.Descripcion));
                pM.Into("Credito", new TValue(Cols.Credito));
                pM.Into("Monto", new TValue(Cols.Monto));
                pM.Into("Centro_Costo", new TValue(Cols.Centro_Costo));
                pM.Into("Centro_Costo2", new TValue(Cols.Centro_Costo2));
                pM.Into("Centro_Costo3", new TValue(Cols.Centro_Costo3));
                pM.Into("Centro_Costo4", new TValue(Cols.Centro_Costo4));
                pM.Into("Centro_Costo5", new TValue(Cols.Centro_Costo5));
                if (!pM.Execute())
                {
                    Metodos.Save_Msg(this, pM.MSG_Error, "Guardar");
                    MsgError = pM.MSG_Error;
                    res = false;
                }
                return res;
            }
            catch (Exception er)
            {
                Metodos.Save_Msg(this, er.Message, "Guardar");
                MsgError = er.Message;
                return false;
            }
        }


        /// <summary>
        /// Lists lines matching pParam. Each key filter is added only when its value is greater
        /// than zero, so 0 or a negative means "any". For example, Empresa = 1 with every other
        /// field 0 returns all lines of company 1. There is no Linea filter and no ORDER BY, so row
        /// order is whatever the database returns.
        /// </summary>
        public bool Listar(ParamFilter pParam)
        {
            try
            {
                List<TRegPLNotasGenDetalle> pdata_reg = new List<TRegPLNotasGenDetalle>();
                TQuery pQ = new TQuery(base._Transaccion.Conexion);
                pQ.Selected(new TField("A", "Empresa"));
                pQ.Selected(new TField("A", "Empleado"));
                pQ.Selected(new TField("A", "TipoPlanilla"));
                pQ.Selected(new TField("A", "NumNomina"));
                pQ.Selected(new TField("A", "TipoNota"));
                pQ.Selected(new TField("A", "Linea"));
                pQ.Selected(new TField("A", "CtaContable"));
                pQ.Selected(new TField("A", "Descripcion"));
                pQ.Selected(new TField("A", "Credito"));
                pQ.Selected(new TField("A", "Monto"));
                pQ.Selected(new TField("A", "Centro_Costo"));
                pQ.Selected(new TField("A", "Centro_Costo2"));
                pQ.Selected(new TField("A", "Centro_Costo3"));
                pQ.Selected(new TField("A", "Centro_Costo4"));
                pQ.Selected(new TField("A", "Centro_Costo5"));
                pQ.From(new TFrom("Pl_NotasGenDetalle", "A", true));
                if (pParam.Empresa > 0)
                {
                    pQ.Where(new TField("A", "Empresa"), OperadoresFiltros.Igual, new TValue(pParam.Empresa));
                }

                if (pParam.Empleado > 0)
                {
                    pQ.Where(new TField("A", "Empleado"), OperadoresFiltros.Igual, new TValue(pParam.Empleado));
                }

                if (pParam.TipoPlanilla > 0)
                {
                    pQ.Where(new TField("A", "TipoPlanilla"), OperadoresFiltros.Igual, new TValue(pParam.TipoPlanilla));
                }

                if (pParam.NumNomina > 0)
                {
                    pQ.Where(new TField("A", "NumNomina"), OperadoresFiltros.Igual, new TValue(pParam.NumNomina));
                }

                // pParam.TipoDoc is the value compared with the TipoNota column.
                if (pParam.TipoDoc > 0)
                {
                    pQ.Where(new TField("A", "TipoNota"), OperadoresFiltros.Igual, new TValue(pParam.TipoDoc));
                }
                if (pQ.Open())
                {
                    // With no rows, ColsList keeps its previous contents, and unlike the other
                    // failure paths nothing is passed to Save_Msg.
                    if (pQ.RowCount > 0)
                    {
                        _Eof = false;
                        Clear();
                        _Data.Tables.Add(pQ.Data);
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
                    Metodos.Save_Msg(this, pQ.MSG_Error, "Listar");
                    MsgError = pQ.MSG_Error;
                    return false;
                }  
            }
            catch (Exception er)
            {
                Metodos.Save_Msg(this, er.Message, "Listar");
                MsgError = er.Message;
                return false;
            }
        }

        #region pRIVATE
        /// <summary>
        /// Rebuilds ColsList from every row of _Data.Tables[0]. Because Record_Col assigns Cols for
        /// each row, Cols ends up holding the values of the last row.
        /// </summary>
        private void Record_Load_List()
        {
            this.ColsList.Clear();
            foreach (DataRow Dr in base._Data.Tables[0].Rows)
            {
                TRegPLNotasGenDetalle pdata_reg = new TRegPLNotasGenDetalle();
                pdata_reg = Record_Col(Dr);
                this.ColsList.Add(pdata_reg);
            }
        }

        /// <summary>
        /// Turns the first row of _Data.Tables[0] into Cols after a single-row lookup.
        /// </summary>
        private void Record_Load()
        {
            Cols = new TRegPLNotasGenDetalle();
            Cols = Record_Col(_Data.Tables[0].Rows[0]);
        }
        /// <summary>
        /// Maps one DataRow to a new record, storing it in Cols as well as returning it.
        /// Field&lt;T&gt; with a non-nullable T throws on a database NULL; that exception reaches
        /// the calling method's catch, which returns false.
        /// </summary>
        private TRegPLNotasGenDetalle Record_Col(DataRow pItem)
        {
            Cols = new TRegPLNotasGenDetalle();
            Cols.Empresa = pItem.Field<Int32>("Empresa");
            Cols.Empleado = pItem.Field<Int32>("Empleado");
            Cols.TipoPlanilla = pItem.Field<Int32>("TipoPlanilla");
            Cols.NumNomina = pItem.Field<Int32>("NumNomina");
            Cols.TipoNota = pItem.Field<Int32>("TipoNota");
            Cols.Linea = pItem.Field<Int32>("Linea");
            Cols.CtaContable = pItem.Field<Int32>("CtaContable");
            Cols.Descripcion = pItem.Field<string>("Descripcion");
            Cols.Credito = pItem.Field<Boolean>("Credito");
            Cols.Monto = pItem.Field<decimal>("Monto");
            Cols.Centro_Costo = pItem.Field<Int32>("Centro_Costo");
            // Centro_Costo2 to Centro_Costo5 fall back to 0 when the result table has no such
            // column. Centro_Costo itself has no fallback and must be present in the result.
            Cols.Centro_Costo2 = pItem.Table.Columns.Contains("Centro_Costo2") ? pItem.Field<Int32>("Centro_Costo2") : 0;
            Cols.Centro_Costo3 = pItem.Table.Columns.Contains("Centro_Costo3") ? pItem.Field<Int32>("Centro_Costo3") : 0;
            Cols.Centro_Costo4 = pItem.Table.Columns.Contains("Centro_Costo4") ? pItem.Field<Int32>("Centro_Costo4") : 0;
            Cols.Centro_Costo5 = pItem.Table.Columns.Contains("Centro_Costo5") ? pItem.Field<Int32>("Centro_Costo5") : 0;
            return Cols;
        }

        /// <summary>
        /// Runs the PL_Consecutivo stored procedure with no parameters and returns the integer in
        /// the first column of its first row. Returns -1 when execution fails or anything throws.
        /// </summary>
        public int Next_Identity()
        {
            try
            {
                int result = -1;
                TStoreProcedure pSP = new TStoreProcedure(_Transaccion.Conexion);
                pSP.ResultData = true;
                pSP.SpName = "PL_Consecutivo";
                if (!pSP.Execute())
                {
                    MsgError = pSP.MSG_Error;
                    return -1;
                }
                else
                {
                    // The result is stored in _Data under the name Consecutivo after removing any
                    // earlier table of that name, because a DataSet rejects a second table with
                    // the same name.
                    pSP.Data.TableName = "Consecutivo";
                    if (_Data.Tables.Contains("Consecutivo"))
                    {
                        _Data.Tables.Remove("Consecutivo");
                    }
                    _Data.Tables.Add(pSP.Data);
                    // An empty result makes Rows[0] throw, and the catch turns that into -1.
                    result = pSP.Data.Rows[0].Field<int>(0);
                }
                return result;
            }
            catch (Exception er)
            {
                Metodos.Save_Msg(this, er.Message, "Next_Identity");
                MsgError = er.Message;
                return -1;
            }
        }

        #endregion
    }
}
