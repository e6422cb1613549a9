/*
 * Reads and writes rows of table PL_ExcepcionesFeriados, whose rows are found by Empresa, Dia and
 * Mes, using insert, update, delete and select statements built on the connection of the inherited
 * _Transaccion. Guardar, Modificar, Eliminar and ListKey take their values from Cols. ListKey
 * loads the one row it finds back into Cols, and Listar loads every matching row into ColsList.
 * Both place the query result as the first table of _Data and turn each DataRow into a record
 * through Record_Col. Failures do not throw: methods return false, or -1 in Next_Identity, put the
 * text in MsgError and in most paths log it with Metodos.Save_Msg.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using WELVAVEX.AccesoTablas;
using WELVAVEX.Mensajes;

namespace WELVAVEX.Planillas
{
    public class TExcepcionesFeriados : TManagerTable
    {
        /// <summary>
        /// Cols is the input of Guardar, Modificar, Eliminar and ListKey and the output of ListKey.
        /// Record_Col also overwrites it, so after Listar it holds the last row read.
        /// </summary>
        public TRegExcepcionesFeriados Cols { get; set; }
        /// <summary>
        /// Filled only by Listar, which empties it first even when the query then fails.
        /// </summary>
        public List<TRegExcepcionesFeriados> ColsList { get; set; }

        public TExcepcionesFeriados(Acceso_Generico pConexion) : base(pConexion)
        {
            Cols = new TRegExcepcionesFeriados();
            ColsList = new List<TRegExcepcionesFeriados>();
            // MsgError is set only on failure and never reset on success, so check the return
            // value before reading it.
            MsgError = "";
        }

        public bool Modificar()
        {
            try
            {
                bool result = true;
                // If _Transaccion is null, the exception is caught below and reported as a false
                // result.
                TUpdate SQLUpdate = new TUpdate(this._Transaccion.Conexion);
                SQLUpdate.Table = "PL_ExcepcionesFeriados";
                SQLUpdate.SetValue("Nombre", new TValue(Cols.Nombre));
                SQLUpdate.SetValue("Usuario", new TValue(Cols.Usuario));
                // Dia and Mes take the new values while the WHERE uses DiaAnt and MesAnt. For
                // example, to move an exception from 25/12 to 26/12, set DiaAnt=25, MesAnt=12,
                // Dia=26, Mes=12.
                SQLUpdate.SetValue("Dia", new TValue(Cols.Dia));
                SQLUpdate.SetValue("Mes", new TValue(Cols.Mes));
                // Timestamps come from TGetDate, not from Cols, so Cols.Fecha_Modificacion is
                // ignored here.
                SQLUpdate.SetValue("Fecha_Modificacion", new TGetDate());
                SQLUpdate.SetValue("Estado", new TValue(Cols.Estado));
                SQLUpdate.SetValue("Usuario_Modifica", new TValue(Cols.Usuario_Modifica));
                SQLUpdate.SetValue("Usuario_Fecha_Actualiza", new TGetDate());
                // Empresa, DiaAnt and MesAnt must hold the key currently stored, otherwise the
                // filters match a different row or none.
                SQLUpdate.Where(new TField("Empresa"), OperadoresFiltros.Igual, new TValue(Cols.Empresa));
                SQLUpdate.Where(new TField("Dia"), OperadoresFiltros.Igual, new TValue(Cols.DiaAnt));
                SQLUpdate.Where(new TField("Mes"), OperadoresFiltros.Igual, new TValue(Cols.MesAnt));
                // On a failed Execute, the statement's own MSG_Error is both logged and kept in
                // MsgError.
                if (!SQLUpdate.Execute())
                {
                    Metodos.Save_Msg(this, SQLUpdate.MSG_Error, "Modificar");
                    MsgError = SQLUpdate.MSG_Error;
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
                TDelete SQLDelete = new TDelete(this._Transaccion.Conexion);
                SQLDelete.Table = "PL_ExcepcionesFeriados";
                SQLDelete.Where(new TField("Empresa"), OperadoresFiltros.Igual, new TValue(Cols.Empresa));
                // Unlike Modificar, the key comes from Dia and Mes, so Cols must hold the current
                // stored key.
                SQLDelete.Where(new TField("Dia"), OperadoresFiltros.Igual, new TValue(Cols.Dia));
                SQLDelete.Where(new TField("Mes"), OperadoresFiltros.Igual, new TValue(Cols.Mes));
                if (!SQLDelete.Execute())
                {
                    Metodos.Save_Msg(this, SQLDelete.MSG_Error, "Eliminar");
                    MsgError = SQLDelete.MSG_Error;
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
                TRegExcepcionesFeriados _Cols = new TRegExcepcionesFeriados();
                TQuery SQLdc = new TQuery(this._Transaccion.Conexion);
                SQLdc.Selected(new TField("A", "Empresa"));
                SQLdc.Selected(new TField("A", "Dia"));
                SQLdc.Selected(new TField("A", "Mes"));
                SQLdc.Selected(new TField("A", "Nombre"));
                SQLdc.Selected(new TField("A", "Usuario"));
                SQLdc.Selected(new TField("A", "Fecha_Creacion"));
                SQLdc.Selected(new TField("A", "Fecha_Modificacion"));
                SQLdc.Selected(new TField("A", "Estado"));
                SQLdc.Selected(new TField("A", "Usuario_Modifica"));
                SQLdc.Selected(new TField("A", "Usuario_Fecha_Actualiza"));
                SQLdc.From(new TFrom("PL_ExcepcionesFeriados", "A", true));
                // All three key columns are filtered, so at most the rows of one company, day and
                // month come back.
                SQLdc.Where(new TField("A", "Empresa"), OperadoresFiltros.Igual, new TValue(Cols.Empresa));
                SQLdc.Where(new TField("A", "Dia"), OperadoresFiltros.Igual, new TValue(Cols.Dia));
                SQLdc.Where(new TField("A", "Mes"), OperadoresFiltros.Igual, new TValue(Cols.Mes));
                if (SQLdc.Open())
                {
                    // When no row matches, the log gets a fixed not-found text while MsgError
                    // takes the query's MSG_Error.
                    if (SQLdc.RowCount > 0)
                    {
                        this._Eof = false;
                        Clear();
                        // Record_Load reads _Data.Tables[0], so the result has to be the first
                        // table there when it runs.
                        this._Data.Tables.Add(SQLdc.Data);
                        // Only row 0 is loaded into Cols; any further rows are ignored.
                        Record_Load();
                        return true;
                    }
                    else
                    {
                        Metodos.Save_Msg(this, "No se encontró el registro", "ListKey");
                        this.MsgError = SQLdc.MSG_Error;
                        return false;
                    }
                }
                else
                {
                    Metodos.Save_Msg(this, SQLdc.MSG_Error, "ListKey");
                    this.MsgError = SQLdc.MSG_Error;
                    return false;
                }
            }
            catch (Exception ex)
            {
                Metodos.Save_Msg(this, ex.Message, "ListKey");
                this.MsgError = ex.Message;
                return false;
            }
        }

        public bool Guardar()
        {
            try
            {
                bool result = true;
                WELVAVEX.AccesoDatos.TInsert SQLInsert = new WELVAVEX.AccesoDatos.TInsert(this._Transaccion.Conexion);
                SQLInsert.Table = "PL_ExcepcionesFeriados";
                SQLInsert.Into("Empresa", new TValue(Cols.Empresa));
                SQLInsert.Into("Dia", new TValue(Cols.Dia));
                SQLInsert.Into("Mes", new TValue(Cols.Mes));
                SQLInsert.Into("Nombre", new TValue(Cols.Nombre));
                SQLInsert.Into("Usuario", new TValue(Cols.Usuario));
                // Fecha_Creacion, Fecha_Modificacion and Usuario_Fecha_Actualiza are all stamped
                // at insert time; the matching Cols values are not used.
                SQLInsert.Into("Fecha_Creacion", new TGetDate());
                SQLInsert.Into("Fecha_Modificacion", new TGetDate());
                SQLInsert.Into("Estado", new TValue(Cols.Estado));
                SQLInsert.Into("Usuario_Modifica", new TValue(Cols.Usuario_Modifica));
                SQLInsert.Into("Usuario_Fecha_Actualiza", new TGetDate());
                if (!SQLInsert.Execute())
                {
                    Metodos.Save_Msg(this, SQLInsert.MSG_Error, "Guardar");
                    this.MsgError = SQLInsert.MSG_Error;
                    result = false;
                }
                return result;
            }
            catch (Exception ex)
            {
                Metodos.Save_Msg(this, ex.Message, "Guardar");
                this.MsgError = ex.Message;
                return false;
            }
        }

        public bool Listar(ParamFilter pParam)
        {
            try
            {
                ColsList.Clear();
                List<TRegExcepcionesFeriados> Items = new List<TRegExcepcionesFeriados>();
                WELVAVEX.AccesoDatos.TQuery SQLdc = new WELVAVEX.AccesoDatos.TQuery(this._Transaccion.Conexion);
                SQLdc.Selected(new TField("A", "Empresa"));
                SQLdc.Selected(new TField("A", "Dia"));
                SQLdc.Selected(new TField("A", "Mes"));
                SQLdc.Selected(new TField("A", "Nombre"));
                SQLdc.Selected(new TField("A", "Usuario"));
                SQLdc.Selected(new TField("A", "Fecha_Creacion"));
                SQLdc.Selected(new TField("A", "Fecha_Modificacion"));
                SQLdc.Selected(new TField("A", "Estado"));
                SQLdc.Selected(new TField("A", "Usuario_Modifica"));
                SQLdc.Selected(new TField("A", "Usuario_Fecha_Actualiza"));
                SQLdc.From(new TFrom("PL_ExcepcionesFeriados", "A", true));
                // A filter is added only for a value above zero. For example, Empresa=3, Dia=0,
                // Mes=12 returns every day in December for company 3, and all zeros return the
                // whole table.
                if (pParam.Empresa > 0)
                {
                    SQLdc.Where(new TField("A", "Empresa"), OperadoresFiltros.Igual, new TValue(pParam.Empresa));
                }
                if (pParam.Dia > 0)
                {
                    SQLdc.Where(new TField("A", "Dia"), OperadoresFiltros.Igual, new TValue(pParam.Dia));
                }
                if (pParam.Mes > 0)
                {
                    SQLdc.Where(new TField("A", "Mes"), OperadoresFiltros.Igual, new TValue(pParam.Mes));
                }
                if (SQLdc.Open())
                {
                    if (SQLdc.RowCount > 0)
                    {
                        _Eof = false;
                        Clear();
                        _Data.Tables.Add(SQLdc.Data);
                        // ColsList was emptied at the start, so it holds only this call's rows.
                        Record_Load_List();
                        return true;
                    }
                    else
                    {
                        // An empty result is not logged, only reported through MsgError.
                        MsgError = "No hay datos por mostrar";
                        return false;
                    }
                }
                else
                {
                    Metodos.Save_Msg(this, SQLdc.MSG_Error, "Listar");
                    MsgError = SQLdc.MSG_Error;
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

        private void Record_Load_List()
        {
            // Every row of the first table of _Data becomes one entry, in the order the query
            // returned them.
            foreach (System.Data.DataRow item in _Data.Tables[0].Rows)
            {
                TRegExcepcionesFeriados reg = new TRegExcepcionesFeriados();
                // The instance made on the line above is replaced by the one Record_Col returns.
                reg = Record_Col(item);
                ColsList.Add(reg);
            }
        }

        private void Record_Load()
        {
            Cols = new TRegExcepcionesFeriados();
            // Record_Col already assigns Cols, so this assignment stores the same object.
            Cols = Record_Col(_Data.Tables[0].Rows[0]);
        }

        /// <summary>
        /// Each call creates a fresh object, assigns it to Cols and returns it, so the list entries
        /// are distinct objects. Field&lt;T&gt; with int, DateTime or bool throws
        /// InvalidCastException on a DBNull column, which the caller's catch turns into false.
        /// String columns simply yield null.
        /// </summary>
        private TRegExcepcionesFeriados Record_Col(System.Data.DataRow pItem)
        {
            Cols = new TRegExcepcionesFeriados();
            Cols.Empresa = pItem.Field<int>("Empresa");
            Cols.Dia = pItem.Field<int>("Dia");
            Cols.Mes = pItem.Field<int>("Mes");
            Cols.Nombre = pItem.Field<string>("Nombre");
            Cols.Usuario = pItem.Field<string>("Usuario");
            Cols.Fecha_Creacion = pItem.Field<DateTime>("Fecha_Creacion");
            Cols.Fecha_Modificacion = pItem.Field<DateTime>("Fecha_Modificacion");
            Cols.Estado = pItem.Field<bool>("Estado");
            Cols.Usuario_Modifica = pItem.Field<string>("Usuario_Modifica");
            Cols.Usuario_Fecha_Actualiza = pItem.Field<DateTime>("Usuario_Fecha_Actualiza");
            return Cols;
        }

        /// <summary>
        /// Runs stored procedure PL_Consecutivo and returns the int in the first column of its
        /// first row, or -1 on any failure.
        /// </summary>
        public int Next_Identity()
        {
            try
            {
                int vNumReg = -1;
                WELVAVEX.AccesoDatos.TStoreProcedure Procedure = new WELVAVEX.AccesoDatos.TStoreProcedure(_Transaccion.Conexion);
                Procedure.ResultData = true;
                Procedure.SpName = "PL_Consecutivo";
                if (Procedure.Execute())
                {
                    Procedure.Data.TableName = "Consecutivo";
                    // The result table is kept in _Data under the name Consecutivo. _Data must not
                    // already hold a table of that name, or Add throws and the method returns -1.
                    _Data.Tables.Add(Procedure.Data);
                    // An empty result throws at Rows[0] and ends in the catch, returning -1.
                    vNumReg = Procedure.Data.Rows[0].Field<int>(0);
                }
                else
                {
                    // This failure path sets MsgError but does not call Metodos.Save_Msg, unlike
                    // the catch below.
                    MsgError = Procedure.MSG_Error;
                    vNumReg = -1;
                }
                return vNumReg;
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
