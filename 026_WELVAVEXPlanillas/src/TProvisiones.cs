/*
 * Reads and writes rows of the PL_Provisiones table, keyed by Empresa and id, through the
 * WELVAVEX.AccesoTablas query builders on the connection of the inherited _Transaccion. Cols
 * carries the key and values into Guardar, Modificar, Eliminar and ListKey, and ListKey and Listar
 * replace it with what they read. Listar also fills ColsList. Guardar first obtains the id from
 * Next_Identity, which passes Cols.Empresa to a stored procedure, so Empresa must be set before
 * saving. Every public method catches its own exceptions, puts the text in MsgError, and reports
 * failure as false or -1.
 */
using WELVAVEX.AccesoTablas;
using WELVAVEX.Mensajes;
using System;
using System.Collections.Generic;
using System.Data;

namespace WELVAVEX.Planillas
{
    public class TProvisiones : TManagerTable
    {
        /// <summary>
        /// Holds the current record. Record_Col assigns a new instance here for each row it reads,
        /// so a reference taken before ListKey or Listar keeps the old values.
        /// </summary>
        public TRegProvisiones Cols { get; set; }
        /// <summary>
        /// Filled by Listar, which empties it first.
        /// </summary>
        public List<TRegProvisiones> ColsList { get; set; }
        /// <summary>
        /// MsgError is only written on failure, so after a later success it can still hold the text
        /// of an earlier failure.
        /// </summary>
        public TProvisiones(Acceso_Generico pConexion) : base(pConexion)
        {
            Cols = new TRegProvisiones();
            ColsList = new List<TRegProvisiones>();
            MsgError = "";
        }

        /// <summary>
        /// Rewrites every non-key column from Cols on the row that matches Empresa and id; neither
        /// key column is changed. Usuario_Fecha_Actualiza comes from TGetDate rather than from
        /// Cols, so any value a caller puts in Cols.Usuario_Fecha_Actualiza is not written.
        /// </summary>
        public bool Modificar()
        {
            try
            {
                var resultado = true;
                var sql = new TUpdate(_Transaccion.Conexion);
                sql.Table = ("PL_Provisiones");
                sql.SetValue("Descripcion", new TValue(Cols.Descripcion));
                sql.SetValue("Aplica", new TValue(Cols.Aplica));
                sql.SetValue("CtaContable", new TValue(Cols.CtaContable));
                sql.SetValue("Porcentaje", new TValue(Cols.Porcentaje));
                sql.SetValue("Centro_Costo", new TValue(Cols.Centro_Costo));
                sql.SetValue("Cuenta_Gasto", new TValue(Cols.Cuenta_Gasto));
                sql.SetValue("Porcentaje_Pensionados", new TValue(Cols.Porcentaje_Pensionados));
                sql.SetValue("MontoMaximoDeduccion", new TValue(Cols.MontoMaximoDeduccion));
                sql.SetValue("Excluye_EmpleadosMagisterio", new TValue(Cols.Excluye_EmpleadosMagisterio));
                sql.SetValue("Usuario_Modifica", new TValue(Cols.Usuario_Modifica));
                sql.SetValue("Usuario_Fecha_Actualiza", new TGetDate());
                sql.SetValue("Centro_Costo2", new TValue(Cols.Centro_Costo2));
                sql.SetValue("Centro_Costo3", new TValue(Cols.Centro_Costo3));
                sql.SetValue("Centro_Costo4", new TValue(Cols.Centro_Costo4));
                sql.SetValue("Centro_Costo5", new TValue(Cols.Centro_Costo5));
                sql.Where(new TField("Empresa"), OperadoresFiltros.Igual, new TValue(Cols.Empresa));
                sql.Where(new TField("id"), OperadoresFiltros.Igual, new TValue(Cols.id));
                if (!sql.Execute())
                {
                    Metodos.Save_Msg(this, sql.MSG_Error, "Modificar");
                    MsgError = sql.MSG_Error;
                    resultado = false;
                }
                return resultado;
            }
            catch (Exception ex)
            {
                Metodos.Save_Msg(this, ex.Message, "Modificar");
                MsgError = ex.Message;
                return false;
            }
        }

        /// <summary>
        /// Deletes by Empresa and id only, both taken from Cols. The remaining fields of Cols play
        /// no part.
        /// </summary>
        public bool Eliminar()
        {
            try
            {
                var resultado = true;
                var sql = new TDelete(_Transaccion.Conexion);
                sql.Table = ("PL_Provisiones");
                sql.Where(new TField("Empresa"), OperadoresFiltros.Igual, new TValue(Cols.Empresa));
                sql.Where(new TField("id"), OperadoresFiltros.Igual, new TValue(Cols.id));
                if (!sql.Execute())
                {
                    Metodos.Save_Msg(this, sql.MSG_Error, "Eliminar");
                    MsgError = sql.MSG_Error;
                    resultado = false;
                }
                return resultado;
            }
            catch (Exception ex)
            {
                Metodos.Save_Msg(this, ex.Message, "Eliminar");
                MsgError = ex.Message;
                return false;
            }

        }

        /// <summary>
        /// Fetches the row for Cols.Empresa and Cols.id, selecting the same seventeen columns as
        /// Listar, and replaces Cols with it when found.
        /// </summary>
        public bool ListKey()
        {
            try
            {
                var row = new TRegProvisiones();
                var sql = new TQuery(_Transaccion.Conexion);
                sql.Selected(new TField("A", "Empresa"));
                sql.Selected(new TField("A", "id"));
                sql.Selected(new TField("A", "Descripcion"));
                sql.Selected(new TField("A", "Aplica"));
                sql.Selected(new TField("A", "CtaContable"));
                sql.Selected(new TField("A", "Porcentaje"));
                sql.Selected(new TField("A", "Centro_Costo"));
                sql.Selected(new TField("A", "Cuenta_Gasto"));
                sql.Selected(new TField("A", "Porcentaje_Pensionados"));
                sql.Selected(new TField("A", "MontoMaximoDeduccion"));
                sql.Selected(new TField("A", "Excluye_EmpleadosMagisterio"));
                sql.Selected(new TField("A", "Usuario_Modifica"));
                sql.Selected(new TField("A", "Usuario_Fecha_Actualiza"));
                sql.Selected(new TField("A", "Centro_Costo2"));
                sql.Selected(new TField("A", "Centro_Costo3"));
                sql.Selected(new TField("A", "Centro_Costo4"));
                sql.Selected(new TField("A", "Centro_Costo5"));
                sql.From(new TFrom("PL_Provisiones", "A", true));
                sql.Where(new TField("A", "Empresa"), OperadoresFiltros.Igual, new TValue(Cols.Empresa));
                sql.Where(new TField("A", "id"), OperadoresFiltros.Igual, new TValue(Cols.id));
                if (sql.Open())
                {
                    if (sql.RowCount > 0)
                    {
                        // Record_Load reads Tables[0].Rows[0], so this result must become the
                        // first table of _Data. The RowCount check above ensures that the row
                        // exists.
                        _Eof = false;
                        Clear();
                        _Data.Tables.Add(sql.Data);
                        Record_Load();
                        return true;
                    }
                    else
                    {
                        Metodos.Save_Msg(this, "No se encontró el registro", "ListKey");
                        MsgError = sql.MSG_Error;
                        return false;
                    }
                }
                else
                {
                    Metodos.Save_Msg(this, sql.MSG_Error, "ListKey");
                    MsgError = sql.MSG_Error;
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
        /// Inserts a new row whose id comes from Next_Identity. Any id the caller set in Cols is
        /// overwritten. After the call Cols.id holds the number obtained, even when the insert
        /// itself then fails.
        /// </summary>
        public bool Guardar()
        {
            try
            {
                var resultado = true;
                var sql = new TInsert(_Transaccion.Conexion);
                Cols.id = Next_Identity();
                // -1 is the failure value of Next_Identity, which has already set MsgError.
                // Nothing is inserted and Guardar logs nothing further.
                if (Cols.id == -1)
                {
                    return false;
                }
                sql.Table = ("PL_Provisiones");
                sql.Into("Empresa", new TValue(Cols.Empresa));
                sql.Into("id", new TValue(Cols.id));
                sql.Into("Descripcion", new TValue(Cols.Descripcion));
                sql.Into("Aplica", new TValue(Cols.Aplica));
                sql.Into("CtaContable", new TValue(Cols.CtaContable));
                sql.Into("Porcentaje", new TValue(Cols.Porcentaje));
                sql.Into("Centro_Costo", new TValue(Cols.Centro_Costo));
                sql.Into("Cuenta_Gasto", new TValue(Cols.Cuenta_Gasto));
                sql.Into("Porcentaje_Pensionados", new TValue(Cols.Porcentaje_Pensionados));
                sql.Into("MontoMaximoDeduccion", new TValue(Cols.MontoMaximoDeduccion));
                sql.Into("Excluye_EmpleadosMagisterio", new TValue(Cols.Excluye_EmpleadosMagisterio));
                sql.Into("Usuario_Modifica", new TValue(Cols.Usuario_Modifica));
                // Usuario_Fecha_Actualiza is filled by TGetDate, as in Modificar, not from Cols.
                sql.Into("Usuario_Fecha_Actualiza", new TGetDate());
                sql.Into("Centro_Costo2", new TValue(Cols.Centro_Costo2));
                sql.Into("Centro_Costo3", new TValue(Cols.Centro_Costo3));
                sql.Into("Centro_Costo4", new TValue(Cols.Centro_Costo4));
                sql.Into("Centro_Costo5", new TValue(Cols.Centro_Costo5));
                if (!sql.Execute())
                {
                    Metodos.Save_Msg(this, sql.MSG_Error, "Guardar");
                    MsgError = sql.MSG_Error;
                    resultado = false;
                }
                return resultado;
            }
            catch (Exception ex)
            {
                Metodos.Save_Msg(this, ex.Message, "Guardar");
                MsgError = ex.Message;
                return false;
            }
        }

        /// <summary>
        /// Every filter is optional and is an exact equality. Empresa and Id apply only when they
        /// are greater than zero; Descripcion and Aplica apply only when they are neither null nor
        /// empty. For example, Empresa = 2, Id = 0 and a non-empty Aplica return every row of
        /// Empresa 2 whose Aplica equals that text, whatever its id. Results are sorted ascending
        /// by Descripcion.
        /// </summary>
        public bool Listar(ParamFilter pParam)
        {
            try
            {
                var Lista = new List<TRegProvisiones>();
                var sql = new TQuery(_Transaccion.Conexion);
                sql.Selected(new TField("A", "Empresa"));
                sql.Selected(new TField("A", "id"));
                sql.Selected(new TField("A", "Descripcion"));
                sql.Selected(new TField("A", "Aplica"));
                sql.Selected(new TField("A", "CtaContable"));
                sql.Selected(new TField("A", "Porcentaje"));
                sql.Selected(new TField("A", "Centro_Costo"));
                sql.Selected(new TField("A", "Cuenta_Gasto"));
                sql.Selected(new TField("A", "Porcentaje_Pensionados"));
                sql.Selected(new TField("A", "MontoMaximoDeduccion"));
                sql.Selected(new TField("A", "Excluye_EmpleadosMagisterio"));
                sql.Selected(new TField("A", "Usuario_Modifica"));
                sql.Selected(new TField("A", "Usuario_Fecha_Actualiza"));
                sql.Selected(new TField("A", "Centro_Costo2"));
                sql.Selected(new TField("A", "Centro_Costo3"));
                sql.Selected(new TField("A", "Centro_Costo4"));
                sql.Selected(new TField("A", "Centro_Costo5"));
                sql.From(new TFrom("PL_Provisiones", "A", true));
                if (pParam.Empresa > 0)
                {
                    sql.Where(new TField("A", "Empresa"), OperadoresFiltros.Igual, new TValue(pParam.Empresa));
                }
                if (pParam.Id > 0)
                {
                    sql.Where(new TField("A", "id"), OperadoresFiltros.Igual, new TValue(pParam.Id));
                }
                if (pParam.Descripcion != null && pParam.Descripcion != "")
                {
                    sql.Where(new TField("A", "Descripcion"), OperadoresFiltros.Igual, new TValue(pParam.Descripcion));
                }
                if (pParam.Aplica != null && pParam.Aplica != "")
                {
                    sql.Where(new TField("A", "Aplica"), OperadoresFiltros.Igual, new TValue(pParam.Aplica));
                }
                sql.OrdenBy("A", "Descripcion", TipoOrden.Ascendente);
                if (sql.Open())
                {
                    if (sql.RowCount > 0)
                    {
                        _Eof = false;
                        Clear();
                        _Data.Tables.Add(sql.Data);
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
                    Metodos.Save_Msg(this, sql.MSG_Error, "Listar");
                    MsgError = sql.MSG_Error;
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
        /// Empties ColsList, then adds one distinct record per row of Tables[0]. When it finishes,
        /// Cols holds the last row.
        /// </summary>
        private void Record_Load_List()
        {
            ColsList.Clear();
            foreach (DataRow dr in _Data.Tables[0].Rows)
            {
                var row = new TRegProvisiones();
                row = Record_Col(dr);
                ColsList.Add(row);
            }
        }

        private void Record_Load()
        {
            Cols = new TRegProvisiones();
            Cols = Record_Col(_Data.Tables[0].Rows[0]);
        }

        /// <summary>
        /// Reads the first thirteen columns without any check. Field&lt;int&gt;,
        /// Field&lt;decimal&gt;, Field&lt;bool&gt; and Field&lt;DateTime&gt; throw
        /// InvalidCastException on DBNull, which sends ListKey or Listar to its catch block.
        /// Field&lt;string&gt; returns null for Descripcion, Aplica and Usuario_Modifica.
        /// </summary>
        private TRegProvisiones Record_Col(DataRow pItem)
        {
            Cols = new TRegProvisiones();
            Cols.Empresa = pItem.Field<int>("Empresa");
            Cols.id = pItem.Field<int>("id");
            Cols.Descripcion = pItem.Field<string>("Descripcion");
            Cols.Aplica = pItem.Field<string>("Aplica");
            Cols.CtaContable = pItem.Field<int>("CtaContable");
            Cols.Porcentaje = pItem.Field<decimal>("Porcentaje");
            Cols.Centro_Costo = pItem.Field<int>("Centro_Costo");
            Cols.Cuenta_Gasto = pItem.Field<int>("Cuenta_Gasto");
            Cols.Porcentaje_Pensionados = pItem.Field<decimal>("Porcentaje_Pensionados");
            Cols.MontoMaximoDeduccion = pItem.Field<decimal>("MontoMaximoDeduccion");
            Cols.Excluye_EmpleadosMagisterio = pItem.Field<bool>("Excluye_EmpleadosMagisterio");
            Cols.Usuario_Modifica = pItem.Field<string>("Usuario_Modifica");
            Cols.Usuario_Fecha_Actualiza = pItem.Field<DateTime>("Usuario_Fecha_Actualiza");
            // Centro_Costo2 to Centro_Costo5 fall back to 0 when the row's table has no such
            // column. A column that exists but holds DBNull still throws.
            Cols.Centro_Costo2 = pItem.Table.Columns.Contains("Centro_Costo2") ? pItem.Field<int>("Centro_Costo2") : 0;
            Cols.Centro_Costo3 = pItem.Table.Columns.Contains("Centro_Costo3") ? pItem.Field<int>("Centro_Costo3") : 0;
            Cols.Centro_Costo4 = pItem.Table.Columns.Contains("Centro_Costo4") ? pItem.Field<int>("Centro_Costo4") : 0;
            Cols.Centro_Costo5 = pItem.Table.Columns.Contains("Centro_Costo5") ? pItem.Field<int>("Centro_Costo5") : 0;
            return Cols;
        }

        /// <summary>
        /// Runs PL_ConsecutivoWeb with Cols.Empresa and the text PROVISIONES as parameters, in that
        /// order. It returns the int in the first column of the first result row, or -1 on failure.
        /// Guardar relies on that -1 to stop before inserting.
        /// </summary>
        public int Next_Identity()
        {
            try
            {
                var result = -1;
                var sql = new TStoreProcedure(_Transaccion.Conexion);
                sql.ResultData = true;
                sql.SpName = "PL_ConsecutivoWeb";
                sql.Param(new TValue(Cols.Empresa));
                sql.Param(new TValue("PROVISIONES"));
                if (sql.Execute())
                {
                    // The result is kept in _Data as Consecutivo. An older table with that name is
                    // removed first because DataTableCollection.Add throws DuplicateNameException
                    // on a repeated name.
                    sql.Data.TableName = "Consecutivo";
                    if (_Data.Tables.Contains("Consecutivo"))
                    {
                        _Data.Tables.Remove("Consecutivo");
                    }
                    _Data.Tables.Add(sql.Data);
                    // An empty result makes Rows[0] throw, and DBNull makes Field<int> throw. Both
                    // cases are caught below and yield -1.
                    result = sql.Data.Rows[0].Field<int>(0);
                }
                else
                {
                    // This failure is not passed to Metodos.Save_Msg; only MsgError records it.
                    MsgError = sql.MSG_Error;
                    result = -1;
                }
                return result;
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
