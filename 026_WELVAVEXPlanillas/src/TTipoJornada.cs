/*
 * Reads and writes rows of PL_TipoJornada through query builders bound to the inherited
 * transaction's connection. Each row has an Id, a Descripcion, a Jornada, a tipoJornada code, and
 * the hours and days of a period. Callers set Cols or pass a ParamFilter, call a method, check the
 * bool, and read MsgError on false. Queries put their result in _Data after Clear, and Record_Col
 * maps rows into Cols or ColsList. The public methods catch every exception, log it with the
 * method name through Metodos.Save_Msg and return false or -1 instead.
 */
using WELVAVEX.AccesoTablas;
using WELVAVEX.Mensajes;
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.Globalization;
using System.Linq;

namespace WELVAVEX.Planillas
{
    public class TTipoJornada : TManagerTable
    {
        /// <summary>
        /// Serves as the input for writes and lookups by Id and as the output of ListKey;
        /// Record_Col overwrites it for each row it maps, including during Listar.
        /// </summary>
        public TRegTipoJornada Cols { get; set; }
        public List<TRegTipoJornada> ColsList { get; set; }
        public TTipoJornada(Acceso_Generico pConexion) : base(pConexion)
        {
            Cols = new TRegTipoJornada();
            ColsList = new List<TRegTipoJornada>();
            MsgError = "";
        }

        /// <summary>
        /// Updates every data column and the audit pair of the row whose Id equals Cols.Id; Id
        /// itself is never changed.
        /// </summary>
        public bool Modificar()
        {
            try
            {
                bool Result = true;
                TUpdate Sql = new TUpdate(_Transaccion.Conexion);

                Sql.Table = "PL_TipoJornada";
                Sql.SetValue("Descripcion", new TValue(Cols.Descripcion));
                Sql.SetValue("Jornada", new TValue(Cols.Jornada));
                // HorasPeriodo and DiasPeriodo are sent as text produced by ToString with the
                // invariant culture, so the decimal separator is always a point, as in 7.5, and
                // converts to a numeric column.
                Sql.SetValue("HorasPeriodo", new TValue(Cols.HorasPeriodo.ToString(CultureInfo.InvariantCulture)));
                Sql.SetValue("DiasPeriodo", new TValue(Cols.DiasPeriodo.ToString(CultureInfo.InvariantCulture)));
                Sql.SetValue("tipoJornada", new TValue(Cols.tipoJornada));
                Sql.SetValue("Usuario_Modifica", new TValue(Cols.Usuario_Modifica));
                Sql.SetValue("Usuario_Fecha_Actualiza", new TGetDate());
                Sql.Where(new TField("Id"), OperadoresFiltros.Igual, new TValue(Cols.Id));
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
        /// Deletes by Cols.Id alone; no other field of Cols is read.
        /// </summary>
        public bool Eliminar()
        {
            try
            {
                bool Result = true;
                TDelete Sql = new TDelete(_Transaccion.Conexion);

                Sql.Table = "PL_TipoJornada";
                Sql.Where(new TField("Id"), OperadoresFiltros.Igual, new TValue(Cols.Id));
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
        /// Looks up by Id only, even when Cols.Id is 0. A missing row returns false and logs a
        /// fixed text, while MsgError takes the builder's message.
        /// </summary>
        public bool ListKey()
        {
            try
            {
                TRegTipoJornada Rec = new TRegTipoJornada();
                TQuery Sql = new TQuery(_Transaccion.Conexion);
                Sql.Selected(new TField("A", "Id"));
                Sql.Selected(new TField("A", "Descripcion"));
                Sql.Selected(new TField("A", "Jornada"));
                Sql.Selected(new TField("A", "HorasPeriodo"));
                Sql.Selected(new TField("A", "DiasPeriodo"));
                Sql.Selected(new TField("A", "tipoJornada"));
                Sql.Selected(new TField("A", "Usuario_Modifica"));
                Sql.Selected(new TField("A", "Usuario_Fecha_Actualiza"));
                Sql.From(new TFrom("PL_TipoJornada", "A", true));
                Sql.Where(new TField("A","Id"), OperadoresFiltros.Igual, new TValue(Cols.Id));
                if (Sql.Open())
                {
                    if (Sql.RowCount > 0)
                    {
                        _Eof = false;
                        Clear();
                        _Data.Tables.Add(Sql.Data);
                        // Record_Load maps Rows[0] of _Data.Tables[0] into a fresh Cols.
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
        /// The insert sends no Id and Next_Identity is not called here, so Cols.Id keeps whatever
        /// value it had before the call.
        /// </summary>
        public bool Guardar()
        {
            try
            {
                bool Result = true;
                TInsert Sql = new TInsert(_Transaccion.Conexion);

                Sql.Table = "PL_TipoJornada";
                Sql.Into("Descripcion", new TValue(Cols.Descripcion));
                Sql.Into("Jornada", new TValue(Cols.Jornada));
                Sql.Into("HorasPeriodo", new TValue(Cols.HorasPeriodo.ToString(CultureInfo.InvariantCulture)));
                Sql.Into("DiasPeriodo", new TValue(Cols.DiasPeriodo.ToString(CultureInfo.InvariantCulture)));
                Sql.Into("tipoJornada", new TValue(Cols.tipoJornada));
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
        /// Id filters only when it is above zero, and Descripcion only when it is neither null nor
        /// empty; for example, Id 0 with Descripcion "" returns every row. The match on Descripcion
        /// is exact equality, not a partial search, and rows come back sorted by Descripcion.
        /// </summary>
        public bool Listar(ParamFilter pParam)
        {
            try
            {
                List<TRegTipoJornada> List = new List<TRegTipoJornada>();
                TQuery Sql = new TQuery(_Transaccion.Conexion);
                Sql.Selected(new TField("A", "Id"));
                Sql.Selected(new TField("A", "Descripcion"));
                Sql.Selected(new TField("A", "Jornada"));
                Sql.Selected(new TField("A", "HorasPeriodo"));
                Sql.Selected(new TField("A", "DiasPeriodo"));
                Sql.Selected(new TField("A", "tipoJornada"));
                Sql.Selected(new TField("A", "Usuario_Modifica"));
                Sql.Selected(new TField("A", "Usuario_Fecha_Actualiza"));
                Sql.From(new TFrom("PL_TipoJornada", "A", true));
                if (pParam.Id > 0)
                {
                    Sql.Where(new TField("A", "Id"), OperadoresFiltros.Igual, new TValue(pParam.Id));
                }
                // The non-short-circuit & evaluates both comparisons, which does no harm here
                // because neither one dereferences Descripcion.
                if ((pParam.Descripcion != null) & (pParam.Descripcion != ""))
                {
                    Sql.Where(new TField("A", "Descripcion"), OperadoresFiltros.Igual, new TValue(pParam.Descripcion));
                }
                Sql.OrdenBy(new TField("A", "Descripcion"));
                if (Sql.Open())
                {
                    if (Sql.RowCount > 0)
                    {
                        _Eof = false;
                        Clear();
                        _Data.Tables.Add(Sql.Data);
                        // ColsList is emptied first, so calling this again on one instance does
                        // not duplicate the rows.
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
        /// Because Record_Col writes into Cols, after the loop Cols is the same object as the last
        /// list entry, the last Descripcion in sort order.
        /// </summary>
        private void Record_Load_List()
        {
            ColsList.Clear();
            foreach (DataRow Row in _Data.Tables[0].Rows)
            {
                TRegTipoJornada Rec = new TRegTipoJornada();
                Rec = Record_Col(Row);
                ColsList.Add(Rec);
            }
        }

        private void Record_Load()
        {
            Cols = new TRegTipoJornada();
            Cols = Record_Col(_Data.Tables[0].Rows[0]);
        }

        /// <summary>
        /// Field&lt;T&gt; needs exact types. Id must be Int32, and HorasPeriodo and DiasPeriodo
        /// must be Single, which a SQL real column gives, while a float(53) or decimal column would
        /// throw InvalidCastException. A NULL in Id, either period column or the date also throws;
        /// the calling method catches it and returns false.
        /// </summary>
        private TRegTipoJornada Record_Col(DataRow pItem)
        {
            Cols = new TRegTipoJornada();
            Cols.Id = pItem.Field<int>("Id");
            Cols.Descripcion = pItem.Field<string>("Descripcion");
            Cols.Jornada = pItem.Field<string>("Jornada");
            Cols.HorasPeriodo = pItem.Field<float>("HorasPeriodo");
            Cols.DiasPeriodo = pItem.Field<float>("DiasPeriodo");
            Cols.tipoJornada = pItem.Field<string>("tipoJornada");
            Cols.Usuario_Modifica = pItem.Field<string>("Usuario_Modifica");
            Cols.Usuario_Fecha_Actualiza = pItem.Field<DateTime>("Usuario_Fecha_Actualiza");
            return Cols;
        }

        /// <summary>
        /// Reads column 0 of the first row returned by the PL_Consecutivo stored procedure as
        /// Int32, and keeps that table in _Data under the name Consecutivo. Returns -1 on failure
        /// and sets MsgError, but calls Save_Msg only when an exception is thrown.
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
