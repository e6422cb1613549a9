/*
 * Reads and writes rows of PL_TablaLiquidacion through query builders bound to the connection of
 * the inherited transaction. Each row is a Tipo with an inclusive day range Desde–Hasta, a Valor
 * and a BasePromedioDias. Callers place input in Cols or pass a ParamFilter, call one method,
 * check its bool, and read MsgError when it is false. Reads add the result table to _Data after
 * Clear, then map rows through Record_Col, either one row into Cols or every row into ColsList.
 * The public methods catch every exception, hand the message and their own name to
 * Metodos.Save_Msg, store it in MsgError and return false or -1.
 */
using WELVAVEX.AccesoTablas;
using WELVAVEX.Mensajes;
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.Linq;

namespace WELVAVEX.Planillas
{
    public class TTablaLiquidacion : TManagerTable
    {
        /// <summary>
        /// Serves as the input for writes and key lookups and as the output of ListKey; Record_Col
        /// also overwrites it for every row it maps.
        /// </summary>
        public TRegTablaLiquidacion Cols { get; set; }
        /// <summary>
        /// Filled by Listar and ConsultarPorTipoYRangoDias; its old contents are removed only when
        /// a load returns rows.
        /// </summary>
        public List<TRegTablaLiquidacion> ColsList { get; set; }
        public TTablaLiquidacion(Acceso_Generico pConexion) : base(pConexion)
        {
            Cols = new TRegTablaLiquidacion();
            ColsList = new List<TRegTablaLiquidacion>();
            MsgError = "";
        }

        /// <summary>
        /// Tipo is not in the SET list, so a row keeps its type. Only Valor, the range,
        /// BasePromedioDias and the audit columns change, for the row whose id equals Cols.id.
        /// </summary>
        public bool Modificar()
        {
            try
            {
                bool Result = true;
                TUpdate Sql = new TUpdate(_Transaccion.Conexion);

                Sql.Table = "PL_TablaLiquidacion";
                Sql.SetValue("Valor", new TValue(Cols.Valor));
                Sql.SetValue("Desde", new TValue(Cols.Desde));
                Sql.SetValue("Hasta", new TValue(Cols.Hasta));
                Sql.SetValue("BasePromedioDias", new TValue(Cols.BasePromedioDias));
                Sql.SetValue("Usuario_Modifica", new TValue(Cols.Usuario_Modifica));
                // The update time comes from TGetDate instead of a value built in this code.
                Sql.SetValue("Usuario_Fecha_Actualiza", new TGetDate());
                Sql.Where(new TField("id"), OperadoresFiltros.Igual, new TValue(Cols.id));
                if (!Sql.Execute())
                {
                    Metodos.Save_Msg(this, Sql.MSG_Error, "Modificar");
                    MsgError = Sql.MSG_Error;
                    Result = false;
                }
                return Result;
            }
            catch (Exception ex)
            {
                Metodos.Save_Msg(this, ex.Message, "Modificar");
                MsgError = ex.Message;
                return false;
            }
        }

        /// <summary>
        /// Removes the row whose id equals Cols.id; no other field of Cols is read.
        /// </summary>
        public bool Eliminar()
        {
            try
            {
                bool Result = true;
                TDelete Sql = new TDelete(_Transaccion.Conexion);

                Sql.Table = "PL_TablaLiquidacion";
                Sql.Where(new TField("id"), OperadoresFiltros.Igual, new TValue(Cols.id));
                if (!Sql.Execute())
                {
                    Metodos.Save_Msg(this, Sql.MSG_Error, "Eliminar");
                    MsgError = Sql.MSG_Error;
                    Result = false;
                }
                return Result;
            }
            catch (Exception ex)
            {
                Metodos.Save_Msg(this, ex.Message, "Eliminar");
                MsgError = ex.Message;
                return false;
            }
        }

        /// <summary>
        /// With Cols.id above zero the lookup is by id alone. Otherwise it needs an exact match on
        /// Tipo, Desde and Hasta, so Tipo 1 with Desde 0 and Hasta 30 finds only a row stored with
        /// exactly those bounds, not one that merely covers day 15. On success the first returned
        /// row is loaded into Cols.
        /// </summary>
        public bool ListKey()
        {
            try
            {
                TRegTablaLiquidacion Rec = new TRegTablaLiquidacion();
                TQuery Sql = new TQuery(_Transaccion.Conexion);
                Sql.Selected(new TField("A", "Tipo"));
                Sql.Selected(new TField("A", "Desde"));
                Sql.Selected(new TField("A", "Hasta"));
                Sql.Selected(new TField("A", "Valor"));
                Sql.Selected(new TField("A", "BasePromedioDias"));
                Sql.Selected(new TField("A", "id"));
                Sql.Selected(new TField("A", "Usuario_Modifica"));
                Sql.Selected(new TField("A", "Usuario_Fecha_Actualiza"));
                Sql.From(new TFrom("PL_TablaLiquidacion", "A", true));
                if (Cols.id > 0)
                {
                    Sql.Where(new TField("id"), OperadoresFiltros.Igual, new TValue(Cols.id));
                }
                else
                {
                    Sql.Where(new TField("A","Tipo"), OperadoresFiltros.Igual, new TValue(Cols.Tipo));
                    Sql.Where(new TField("A","Desde"), OperadoresFiltros.Igual, new TValue(Cols.Desde));
                    Sql.Where(new TField("A","Hasta"), OperadoresFiltros.Igual, new TValue(Cols.Hasta));
                }
                if (Sql.Open())
                {
                    // An empty result is logged with a fixed text, while MsgError takes the
                    // builder's message.
                    if (Sql.RowCount > 0)
                    {
                        _Eof = false;
                        Clear();
                        _Data.Tables.Add(Sql.Data);
                        // Record_Load maps only Rows[0] of _Data.Tables[0], so any further
                        // matching rows are not loaded.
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

        /// <summary>
        /// Cols.id is assigned from Next_Identity before the insert and holds -1 when that call
        /// fails; the column list of the insert does not include id.
        /// </summary>
        public bool Guardar()
        {
            try
            {
                bool Result = true;
                TInsert Sql = new TInsert(_Transaccion.Conexion);
                // Next_Identity also adds a table named Consecutivo to _Data as a side effect of
                // this call.
                Cols.id = Next_Identity();

                Sql.Table = "PL_TablaLiquidacion";
                Sql.Into("Tipo", new TValue(Cols.Tipo));
                Sql.Into("Desde", new TValue(Cols.Desde));
                Sql.Into("Hasta", new TValue(Cols.Hasta));
                Sql.Into("Valor", new TValue(Cols.Valor));
                Sql.Into("BasePromedioDias", new TValue(Cols.BasePromedioDias));
                Sql.Into("Usuario_Modifica", new TValue(Cols.Usuario_Modifica));
                Sql.Into("Usuario_Fecha_Actualiza", new TGetDate());
                if (!Sql.Execute())
                {
                    Metodos.Save_Msg(this, Sql.MSG_Error, "Guardar");
                    MsgError = Sql.MSG_Error;
                    Result = false;
                }
                return Result;
            }
            catch (Exception ex)
            {
                Metodos.Save_Msg(this, ex.Message, "Guardar");
                MsgError = ex.Message;
                return false;
            }
        }

        /// <summary>
        /// Each filter applies only when its value is above zero, so zero means no filter. For
        /// example, TipoDoc 2 with DesdeR and HastaR at 0 returns every row of type 2, and a range
        /// starting at day 0 cannot be selected through DesdeR. Results go to ColsList with no
        /// ordering requested.
        /// </summary>
        public bool Listar(ParamFilter pParam)
        {
            try
            {
                List<TRegTablaLiquidacion> List = new List<TRegTablaLiquidacion>();
                TQuery Sql = new TQuery(_Transaccion.Conexion);
                Sql.Selected(new TField("A", "Tipo"));
                Sql.Selected(new TField("A", "Desde"));
                Sql.Selected(new TField("A", "Hasta"));
                Sql.Selected(new TField("A", "Valor"));
                Sql.Selected(new TField("A", "BasePromedioDias"));
                Sql.Selected(new TField("A", "id"));
                Sql.Selected(new TField("A", "Usuario_Modifica"));
                Sql.Selected(new TField("A", "Usuario_Fecha_Actualiza"));
                Sql.From(new TFrom("PL_TablaLiquidacion", "A", true));
                if (pParam.TipoDoc > 0)
                {
                    Sql.Where(new TField("A", "Tipo"), OperadoresFiltros.Igual, new TValue(pParam.TipoDoc));
                }
                if (pParam.DesdeR > 0)
                {
                    Sql.Where(new TField("A", "Desde"), OperadoresFiltros.Igual, new TValue(pParam.DesdeR));
                }
                if (pParam.HastaR > 0)
                {
                    Sql.Where(new TField("A", "Hasta"), OperadoresFiltros.Igual, new TValue(pParam.HastaR));
                }
                if (Sql.Open())
                {
                    if (Sql.RowCount > 0)
                    {
                        _Eof = false;
                        Clear();
                        _Data.Tables.Add(Sql.Data);
                        // ColsList is cleared and then filled with the rows of this query.
                        Record_Load_List();
                        return true;
                    }
                    else
                    {
                        // An empty result sets this fixed message and is not passed to Save_Msg,
                        // unlike a failed open.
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
        /// Returns the rows of type Tipo whose inclusive range holds Dias, that is Desde &lt;= Dias
        /// &lt;= Hasta. Because both ends are inclusive, Dias 30 matches both a row 0–30 and a row
        /// 30–60 if they exist, and both land in ColsList. A Dias outside every range returns false
        /// with "No hay datos por mostrar".
        /// </summary>
        public bool ConsultarPorTipoYRangoDias(int Tipo, int Dias)
        {
            try
            {
                List<TRegTablaLiquidacion> List = new List<TRegTablaLiquidacion>();
                TQuery Sql = new TQuery(_Transaccion.Conexion);
                Sql.Selected(new TField("A", "Tipo"));
                Sql.Selected(new TField("A", "Desde"));
                Sql.Selected(new TField("A", "Hasta"));
                Sql.Selected(new TField("A", "Valor"));
                Sql.Selected(new TField("A", "BasePromedioDias"));
                Sql.Selected(new TField("A", "id"));
                Sql.Selected(new TField("A", "Usuario_Modifica"));
                Sql.Selected(new TField("A", "Usuario_Fecha_Actualiza"));
                Sql.From(new TFrom("PL_TablaLiquidacion", "A", true));
                Sql.Where(new TField("A", "Tipo"), OperadoresFiltros.Igual, new TValue(Tipo));
                // The value is on the left and the column on the right, so MayorOIgual here reads
                // as Dias >= Desde, and MenorOIgual below as Dias <= Hasta.
                Sql.Where(new TValue(Dias), OperadoresFiltros.MayorOIgual, new TField("A", "Desde"));
                Sql.Where(new TValue(Dias), OperadoresFiltros.MenorOIgual, new TField("A", "Hasta"));
                if (Sql.Open())
                {
                    if (Sql.RowCount > 0)
                    {
                        _Eof = false;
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
                    Metodos.Save_Msg(this, Sql.MSG_Error, "ConsultarPorTipoYRangoDias");
                    MsgError = Sql.MSG_Error;
                    return false;
                }
            }
            catch (Exception ex)
            {
                Metodos.Save_Msg(this, ex.Message, "ConsultarPorTipoYRangoDias");
                MsgError = ex.Message;
                return false;
            }
        }

        /// <summary>
        /// Each Record_Col call also assigns Cols, so after the loop Cols refers to the same object
        /// as the last list entry.
        /// </summary>
        private void Record_Load_List()
        {
            ColsList.Clear();
            foreach (DataRow Row in _Data.Tables[0].Rows)
            {
                TRegTablaLiquidacion Rec = new TRegTablaLiquidacion();
                Rec = Record_Col(Row);
                ColsList.Add(Rec);
            }
        }

        private void Record_Load()
        {
            Cols = new TRegTablaLiquidacion();
            Cols = Record_Col(_Data.Tables[0].Rows[0]);
        }

        /// <summary>
        /// Field&lt;T&gt; demands the exact column type: Tipo, Desde, Hasta and id as Int32, Valor
        /// as Double, BasePromedioDias as Decimal and the date as DateTime. A NULL in any of these
        /// value-type columns throws InvalidCastException, which the calling method catches and
        /// turns into false.
        /// </summary>
        private TRegTablaLiquidacion Record_Col(DataRow pItem)
        {
            Cols = new TRegTablaLiquidacion();
            Cols.Tipo = pItem.Field<int>("Tipo");
            Cols.Desde = pItem.Field<int>("Desde");
            Cols.Hasta = pItem.Field<int>("Hasta");
            Cols.Valor = pItem.Field<double>("Valor");
            Cols.BasePromedioDias = pItem.Field<decimal>("BasePromedioDias");
            Cols.id = pItem.Field<int>("id");
            Cols.Usuario_Modifica = pItem.Field<string>("Usuario_Modifica");
            Cols.Usuario_Fecha_Actualiza = pItem.Field<DateTime>("Usuario_Fecha_Actualiza");
            return Cols;
        }

        /// <summary>
        /// Gets the next number from the PL_Consecutivo stored procedure by reading column 0 of its
        /// first row as Int32, and returns -1 when the call fails or throws. A failed Execute sets
        /// MsgError without calling Save_Msg, unlike the catch path.
        /// </summary>
        public int Next_Identity()
        {
            try
            {
                int newId = -1;
                TStoreProcedure QSql = new TStoreProcedure(this._Transaccion.Conexion);
                QSql.ResultData = true;
                QSql.SpName = "PL_Consecutivo";
                if(QSql.Execute())
                {
                    QSql.Data.TableName = "Consecutivo";
                    this._Data.Tables.Add(QSql.Data);
                    newId = QSql.Data.Rows[0].Field<int>(0);
                }
                else
                {
                    this.MsgError = QSql.MSG_Error;
                    newId = -1;
                }
                return newId;
            }
            catch (Exception ex)
            {
                Metodos.Save_Msg(this, ex.Message, "Next_Identity");
                this.MsgError = ex.Message;
                return -1;
            }
        }
    }
}
