/*
 * Keeps rows of the Pl_Polizas table, keyed by Empresa and id, in step with Cols and ColsList
 * through query builders on the inherited transaction connection. Guardar first asks the
 * PL_ConsecutivoWeb stored procedure for the company's next id and only then inserts. Modificar
 * and Eliminar address a row by Cols.Empresa and Cols.id, while ListKey and Listar read rows into
 * the inherited _Data set and copy them into Cols or ColsList. Failures return false, or -1 from
 * Next_Identity, with the reason in MsgError.
 */
namespace WELVAVEX.Planillas
{
    using WELVAVEX.AccesoDatos;
    using WELVAVEX.AccesoTablas;
    using WELVAVEX.Mensajes;
    using System;
    using System.Collections.Generic;
    using System.Data;

    public class TPolizas : TManagerTable
    {
        /// <summary>
        /// Filled by Listar with one new record per row found.
        /// </summary>
        public List<TRegPolizas> ColsList { get; set; }

        /// <summary>
        /// The current record: it supplies the values for writes and lookups and receives the row
        /// loaded by ListKey.
        /// </summary>
        public TRegPolizas Cols { get; set; }

        public TPolizas(Acceso_Generico pconexion) : base(pconexion)
        {
            this.Cols = new TRegPolizas();
            this.ColsList = new List<TRegPolizas>();
            base.MsgError = "";
        }

        /// <summary>
        /// Updates Provision, Numero, Descripcion and Usuario_Modifica on the row matching
        /// Cols.Empresa and Cols.id. Usuario_Fecha_Actualiza is set from TGetDate rather than from
        /// Cols.
        /// </summary>
        public bool Modificar()
        {
            try
            {
                bool res = true;
                TUpdate pm = new TUpdate(base._Transaccion.Conexion)
                {
                    Table = "Pl_Polizas"
                };
                pm.SetValue("Provision", new TValue(this.Cols.Provision));
                pm.SetValue("Numero", new TValue(this.Cols.Numero));
                pm.SetValue("Descripcion", new TValue(this.Cols.Descripcion));
                pm.SetValue("Usuario_Modifica", new TValue(this.Cols.Usuario_Modifica));
                pm.SetValue("Usuario_Fecha_Actualiza", new TGetDate());
                pm.Where(new TField("Empresa"), OperadoresFiltros.Igual, new TValue(this.Cols.Empresa));
                pm.Where(new TField("id"), OperadoresFiltros.Igual, new TValue(this.Cols.id));
                if (!pm.Execute())
                {
                    Metodos.Save_Msg(this, pm.MSG_Error, "Modificar");
                    base.MsgError = pm.MSG_Error;
                    res = false;
                }
                return res;
            }
            catch (Exception er)
            {
                Metodos.Save_Msg(this, er.Message, "Modificar");
                base.MsgError = er.Message;
                return false;
            }
        }
        /// <summary>
        /// Deletes the single row matching Cols.Empresa and Cols.id.
        /// </summary>
        public bool Eliminar()
        {
            try
            {
                bool res = true;
                TDelete pM = new TDelete(base._Transaccion.Conexion);
                pM.Table = "Pl_Polizas";
                pM.Where(new TField("Empresa"), OperadoresFiltros.Igual, new TValue(Cols.Empresa));
                pM.Where(new TField("id"), OperadoresFiltros.Igual, new TValue(Cols.id));
                if (!pM.Execute())
                {
                    Metodos.Save_Msg(this, pM.MSG_Error, "Eliminar");
                    base.MsgError = pM.MSG_Error;
                    res = false;
                }
                return res;
            }
            catch (Exception er)
            {
                Metodos.Save_Msg(this, er.Message, "Eliminar");
                base.MsgError = er.Message;
                return false;
            }
        }
        /// <summary>
        /// Cols.Empresa must be set before calling, because Next_Identity passes it to the stored
        /// procedure. The new id is written into Cols.id before the insert runs, so Cols keeps that
        /// id even if the insert then fails.
        /// </summary>
        public bool Guardar()
        {
            try
            {
                bool res = true;
                TInsert pM = new TInsert(base._Transaccion.Conexion);
                // Next_Identity returns -1 when it fails, and the insert is not attempted in that
                // case.
                Cols.id = Next_Identity();
                if (Cols.id == -1)
                {
                    // This return skips Save_Msg; Next_Identity has already set MsgError.
                    return false;
                }
                pM.Table = "Pl_Polizas";
                pM.Into("Empresa", new TValue(Cols.Empresa));
                pM.Into("id", new TValue(Cols.id));
                pM.Into("Provision", new TValue(Cols.Provision));
                pM.Into("Numero", new TValue(Cols.Numero));
                pM.Into("Descripcion", new TValue(Cols.Descripcion));
                pM.Into("Usuario_Modifica", new TValue(Cols.Usuario_Modifica));
                pM.Into("Usuario_Fecha_Actualiza", new TGetDate());
                if (!pM.Execute())
                {
                    Metodos.Save_Msg(this, pM.MSG_Error, "Guardar");
                    base.MsgError = pM.MSG_Error;
                    res = false;
                }
                return res;
            }
            catch (Exception er)
            {
                Metodos.Save_Msg(this, er.Message, "Guardar");
                base.MsgError = er.Message;
                return false;
            }
        }
        /// <summary>
        /// Loads the row matching Cols.Empresa and Cols.id into Cols, replacing all of its fields
        /// including Usuario_Fecha_Actualiza.
        /// </summary>
        public bool ListKey()
        {
            try
            {
                TRegPolizas pdata_reg = new TRegPolizas();
                TQuery pQ = new TQuery(base._Transaccion.Conexion);
                pQ.Selected(new TField("A", "Empresa"));
                pQ.Selected(new TField("A", "id"));
                pQ.Selected(new TField("A", "Provision"));
                pQ.Selected(new TField("A", "Numero"));
                pQ.Selected(new TField("A", "Descripcion"));
                pQ.Selected(new TField("A", "Usuario_Modifica"));
                pQ.Selected(new TField("A", "Usuario_Fecha_Actualiza"));
                pQ.From(new TFrom("Pl_Polizas", "A", true));
                pQ.Where(new TField("A", "Empresa"), OperadoresFiltros.Igual, new TValue(Cols.Empresa));
                pQ.Where(new TField("A", "id"), OperadoresFiltros.Igual, new TValue(Cols.id));
                if (pQ.Open())
                {
                    if (pQ.RowCount > 0)
                    {
                        _Eof = false;
                        Clear();
                        _Data.Tables.Add(pQ.Data);
                        Record_Load();
                        return true;
                    }
                    else
                    {
                        Metodos.Save_Msg(this, "No se encontró el registro", "ListKey");
                        base.MsgError = pQ.MSG_Error;
                        return false;
                    }
                }
                else
                {
                    Metodos.Save_Msg(this, pQ.MSG_Error, "ListKey");
                    base.MsgError = pQ.MSG_Error;
                    return false;
                }
            }
            catch (Exception er)
            {
                Metodos.Save_Msg(this, er.Message, "ListKey");
                base.MsgError = er.Message;
                return false;
            }
        }
        /// <summary>
        /// Each filter is added only when the matching field of Cols is set (a number above zero,
        /// or a string that is neither null nor empty). The value compared, however, comes from
        /// pParam, so Cols and pParam must both be filled for a filter to apply. Results are sorted
        /// by Descripcion in ascending order.
        /// </summary>
        public bool Listar(ParamFilter pParam)
        {
            try
            {
                List<TRegPolizas> listar = new List<TRegPolizas>();
                TQuery pQ = new TQuery(base._Transaccion.Conexion);
                pQ.Selected(new TField("A", "Empresa"));
                pQ.Selected(new TField("A", "id"));
                pQ.Selected(new TField("A", "Provision"));
                pQ.Selected(new TField("A", "Numero"));
                pQ.Selected(new TField("A", "Descripcion"));
                pQ.Selected(new TField("A", "Usuario_Modifica"));
                pQ.Selected(new TField("A", "Usuario_Fecha_Actualiza"));
                pQ.From(new TFrom("PL_Polizas", "A", true));
                if (Cols.Empresa > 0)
                {
                    pQ.Where(new TField("A", "Empresa"), OperadoresFiltros.Igual, new TValue(pParam.Empresa));
                }

                if (Cols.id > 0)
                {
                    pQ.Where(new TField("A", "id"), OperadoresFiltros.Igual, new TValue(pParam.Id));
                }

                if (Cols.Provision > 0)
                {
                    pQ.Where(new TField("A", "Provision"), OperadoresFiltros.Igual, new TValue(pParam.Provision));
                }

                if (Cols.Numero != null & Cols.Numero != "")
                {
                    pQ.Where(new TField("A", "Numero"), OperadoresFiltros.Igual, new TValue(pParam.Numero));
                }

                if (Cols.Descripcion != null & Cols.Descripcion != "")
                {
                    pQ.Where(new TField("A", "Descripcion"), OperadoresFiltros.Igual, new TValue(pParam.Descripcion));
                }
                pQ.OrdenBy("A", "Descripcion", TipoOrden.Ascendente);
                if (pQ.Open())
                {
                    if (pQ.RowCount > 0)
                    {
                        this._Eof = false;
                        Clear();
                        this._Data.Tables.Add(pQ.Data);
                        Record_Load_List();
                        return true;
                    }
                    else
                    {
                        this.MsgError = "No hay datos por mostrar";
                        return false;
                    }
                }
                else
                {
                    Metodos.Save_Msg(this, pQ.MSG_Error, "Listar");
                    this.MsgError = pQ.MSG_Error;
                    return false;
                }
            }
            catch (Exception er)
            {
                // This catch sets MsgError without logging through Save_Msg.
                this.MsgError = er.Message;
                return false;
            }
        }

        #region Private
        /// <summary>
        /// Replaces Cols with a record built from the first row of _Data.Tables[0].
        /// </summary>
        private void Record_Load()
        {
            this.Cols = new TRegPolizas();
            this.Cols = Record_Col(base._Data.Tables[0].Rows[0]);
        }
        /// <summary>
        /// Empties ColsList first, so calling Listar twice on one instance keeps only the last rows.
        /// </summary>
        private void Record_Load_List()
        {
            ColsList.Clear();
            foreach (DataRow Dr in base._Data.Tables[0].Rows)
            {
                TRegPolizas pdata_reg = new TRegPolizas();
                pdata_reg = Record_Col(Dr);
                ColsList.Add(pdata_reg);
            }
        }

        /// <summary>
        /// Builds a fresh TRegPolizas from one row without touching Cols. Field&lt;T&gt; on a
        /// non-nullable type throws for a database NULL, for example a NULL
        /// Usuario_Fecha_Actualiza, and the calling method's catch turns that into false.
        /// </summary>
        private TRegPolizas Record_Col(DataRow pItem)
        {
            TRegPolizas pReg = new TRegPolizas();
            pReg.Empresa = pItem.Field<Int32>("Empresa");
            pReg.id = pItem.Field<Int32>("id");
            pReg.Provision = pItem.Field<Int32>("Provision");
            pReg.Numero = pItem.Field<string>("Numero");
            pReg.Descripcion = pItem.Field<string>("Descripcion");
            pReg.Usuario_Modifica = pItem.Field<string>("Usuario_Modifica");
            pReg.Usuario_Fecha_Actualiza = pItem.Field<DateTime>("Usuario_Fecha_Actualiza");
            return pReg;
        }
        /// <summary>
        /// Calls PL_ConsecutivoWeb with Cols.Empresa and the text POLIZAS as inputs and returns the
        /// first column of the first result row. Returns -1 if the call fails, throws or returns no
        /// rows.
        /// </summary>
        public int Next_Identity()
        {
            try
            {
                int result = -1;
                TStoreProcedure pSP = new TStoreProcedure(base._Transaccion.Conexion);
                pSP.ResultData = true;
                pSP.SpName = "PL_ConsecutivoWeb";
                pSP.Param(new TValue(Cols.Empresa), TTipoParamSP.Input);
                pSP.Param(new TValue("POLIZAS"), TTipoParamSP.Input);
                if (!pSP.Execute())
                {
                    base.MsgError = pSP.MSG_Error;
                    return -1;
                }
                else
                {
                    // The result is kept in _Data as the Consecutivo table, after dropping any
                    // earlier table of that name, because a DataSet does not accept two tables
                    // with one name.
                    pSP.Data.TableName = "Consecutivo";
                    if (base._Data.Tables.Contains("Consecutivo"))
                    {
                        base._Data.Tables.Remove("Consecutivo");
                    }
                    base._Data.Tables.Add(pSP.Data);
                    result = pSP.Data.Rows[0].Field<int>(0);
                }
                return result;
            }
            catch (Exception er)
            {
                Metodos.Save_Msg(this, er.Message, "Next_Identity");
                base.MsgError = er.Message;
                return -1;
            }
        } 
        #endregion
    }
}
