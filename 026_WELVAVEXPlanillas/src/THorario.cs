/*
 * Reads and writes rows of Pl_Horario, where each row ties a TipoJornada, a Dia and a Hora to a
 * TipoPago string. Writes take their values from Cols. ListKey loads one row by that three-part
 * key into Cols, and Listar fills ColsList through optional filters. Every method goes through
 * query builders on _Transaccion.Conexion and turns failures, including exceptions, into false or
 * -1 with the text in MsgError.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using WELVAVEX.AccesoTablas;
using WELVAVEX.Mensajes;

namespace WELVAVEX.Planillas
{
    /// <summary>
    /// Cols serves both as the input for writes and as the output of ListKey. Record_Col replaces
    /// it on every row read, including while Listar fills ColsList.
    /// </summary>
    public class THorario : TManagerTable
    {
        public TRegHorario Cols { get; set; }
        public List<TRegHorario> ColsList { get; set; }

        /// <summary>
        /// Cols and ColsList start non-null so callers can fill Cols before any write, and MsgError
        /// starts empty.
        /// </summary>
        public THorario(Acceso_Generico pConexion) : base(pConexion)
        {
            Cols = new TRegHorario();
            ColsList = new List<TRegHorario>();
            MsgError = "";
        }

        /// <summary>
        /// Only TipoPago can change, because TipoJornada, Dia and Hora appear only in the WHERE. To
        /// move a slot to another key, this class offers Eliminar followed by Guardar.
        /// </summary>
        public bool Modificar()
        {
            try
            {
                bool result = true;
                TUpdate SQLUpdate = new TUpdate(this._Transaccion.Conexion);
                SQLUpdate.Table = "Pl_Horario";
                SQLUpdate.SetValue("TipoPago", new TValue(Cols.TipoPago));
                SQLUpdate.Where(new TField("TipoJornada"), OperadoresFiltros.Igual, new TValue(Cols.TipoJornada));
                SQLUpdate.Where(new TField("Dia"), OperadoresFiltros.Igual, new TValue(Cols.Dia));
                SQLUpdate.Where(new TField("Hora"), OperadoresFiltros.Igual, new TValue(Cols.Hora));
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

        /// <summary>
        /// Deletes only rows whose TipoJornada, Dia and Hora all equal the values in Cols.
        /// </summary>
        public bool Eliminar()
        {
            try
            {
                bool result = true;
                TDelete SQLDelete = new TDelete(this._Transaccion.Conexion);
                SQLDelete.Table = "Pl_Horario";
                SQLDelete.Where(new TField("TipoJornada"), OperadoresFiltros.Igual, new TValue(Cols.TipoJornada));
                SQLDelete.Where(new TField("Dia"), OperadoresFiltros.Igual, new TValue(Cols.Dia));
                SQLDelete.Where(new TField("Hora"), OperadoresFiltros.Igual, new TValue(Cols.Hora));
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

        /// <summary>
        /// Looks up by the full key held in Cols. On a hit Cols is replaced by the stored row, so
        /// its TipoPago becomes the database value.
        /// </summary>
        public bool ListKey()
        {
            try
            {
                TRegHorario _Cols = new TRegHorario();
                TQuery SQLdc = new TQuery(this._Transaccion.Conexion);
                SQLdc.Selected(new TField("A", "TipoJornada"));
                SQLdc.Selected(new TField("A", "Dia"));
                SQLdc.Selected(new TField("A", "Hora"));
                SQLdc.Selected(new TField("A", "TipoPago"));
                SQLdc.From(new TFrom("Pl_Horario", "A", true));
                SQLdc.Where(new TField("A", "TipoJornada"), OperadoresFiltros.Igual, new TValue(Cols.TipoJornada));
                SQLdc.Where(new TField("A", "Dia"), OperadoresFiltros.Igual, new TValue(Cols.Dia));
                SQLdc.Where(new TField("A", "Hora"), OperadoresFiltros.Igual, new TValue(Cols.Hora));
                if (SQLdc.Open())
                {
                    if (SQLdc.RowCount > 0)
                    {
                        this._Eof = false;
                        Clear();
                        this._Data.Tables.Add(SQLdc.Data);
                        Record_Load();
                        return true;
                    }
                    else
                    {
                        // No match returns false after logging a not-found message, and MsgError
                        // takes the query's error text rather than that message.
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

        /// <summary>
        /// Inserts the four columns from Cols exactly as they are set. No date columns are written
        /// for this table.
        /// </summary>
        public bool Guardar()
        {
            try
            {
                bool result = true;
                WELVAVEX.AccesoDatos.TInsert SQLInsert = new WELVAVEX.AccesoDatos.TInsert(this._Transaccion.Conexion);
                SQLInsert.Table = "Pl_Horario";
                SQLInsert.Into("TipoJornada", new TValue(Cols.TipoJornada));
                SQLInsert.Into("Dia", new TValue(Cols.Dia));
                SQLInsert.Into("Hora", new TValue(Cols.Hora));
                SQLInsert.Into("TipoPago", new TValue(Cols.TipoPago));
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

        /// <summary>
        /// pParam.Id filters TipoJornada and, like Dia and Hora, applies only when above zero.
        /// Example: Id 2, Dia 0, Hora 8 returns every row with TipoJornada 2 and Hora 8 on any Dia.
        /// A Dia or Hora stored as 0 can only be listed with that filter switched off.
        /// </summary>
        public bool Listar(ParamFilter pParam)
        {
            try
            {
                List<TRegHorario> Items = new List<TRegHorario>();
                WELVAVEX.AccesoDatos.TQuery SQLdc = new WELVAVEX.AccesoDatos.TQuery(this._Transaccion.Conexion);
                SQLdc.Selected(new TField("A", "TipoJornada"));
                SQLdc.Selected(new TField("A", "Dia"));
                SQLdc.Selected(new TField("A", "Hora"));
                SQLdc.Selected(new TField("A", "TipoPago"));
                SQLdc.From(new TFrom("Pl_Horario", "A", true));
                if (pParam.Id > 0)
                {
                    SQLdc.Where(new TField("A", "TipoJornada"), OperadoresFiltros.Igual, new TValue(pParam.Id));
                }
                if (pParam.Dia > 0)
                {
                    SQLdc.Where(new TField("A", "Dia"), OperadoresFiltros.Igual, new TValue(pParam.Dia));
                }
                if (pParam.Hora > 0)
                {
                    SQLdc.Where(new TField("A", "Hora"), OperadoresFiltros.Igual, new TValue(pParam.Hora));
                }
                if (SQLdc.Open())
                {
                    if (SQLdc.RowCount > 0)
                    {
                        _Eof = false;
                        Clear();
                        _Data.Tables.Add(SQLdc.Data);
                        // ColsList is emptied first so it holds only the rows of this call.
                        ColsList.Clear();
                        Record_Load_List();
                        return true;
                    }
                    else
                    {
                        // An empty result is reported only through MsgError and false, without
                        // Save_Msg. ColsList keeps its previous contents, since it is cleared only
                        // when rows are found.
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

        /// <summary>
        /// Appends one record per row of _Data.Tables[0]. Listar clears ColsList beforehand, and
        /// Cols ends up as the same object as the last entry added.
        /// </summary>
        private void Record_Load_List()
        {
            foreach (System.Data.DataRow item in _Data.Tables[0].Rows)
            {
                TRegHorario reg = new TRegHorario();
                reg = Record_Col(item);
                ColsList.Add(reg);
            }
        }

        /// <summary>
        /// Reads only the first row, which is the single match expected from the full-key filter in
        /// ListKey.
        /// </summary>
        private void Record_Load()
        {
            Cols = new TRegHorario();
            Cols = Record_Col(_Data.Tables[0].Rows[0]);
        }

        /// <summary>
        /// Builds a new record, assigns it to Cols and returns it. A DBNull in TipoJornada, Dia or
        /// Hora makes Field&lt;int&gt; throw, and the caller's catch turns that into false. A
        /// DBNull TipoPago comes back as null.
        /// </summary>
        private TRegHorario Record_Col(System.Data.DataRow pItem)
        {
            Cols = new TRegHorario();
            Cols.TipoJornada = pItem.Field<int>("TipoJornada");
            Cols.Dia = pItem.Field<int>("Dia");
            Cols.Hora = pItem.Field<int>("Hora");
            Cols.TipoPago = pItem.Field<string>("TipoPago");
            return Cols;
        }

        /// <summary>
        /// Calls PL_Consecutivo, the same procedure that TExcepcionesFeriados uses, and returns the
        /// first column of its first row as an int. It returns -1 when the call fails or anything
        /// throws.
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
                    // The table is added to _Data as Consecutivo, replacing any earlier one.
                    if (_Data.Tables.Contains("Consecutivo"))
                    {
                        _Data.Tables.Remove("Consecutivo");
                    }
                    _Data.Tables.Add(Procedure.Data);
                    // Rows[0] throws on an empty result, and the catch below turns that into -1.
                    vNumReg = Procedure.Data.Rows[0].Field<int>(0);
                }
                else
                {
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
