/*
 * Reads and writes rows of the PL_ProvEmpleado table through the WELVAVEX.AccesoTablas query
 * builders, on the connection of the inherited _Transaccion. Cols serves as both input and output:
 * Guardar, Modificar, Eliminar and ListKey take their values and key from it, and ListKey and
 * Listar replace it with what they read. Callers must therefore fill its key fields before each
 * write or lookup. Listar also fills ColsList, and Next_Identity returns a number from a stored
 * procedure. Every public method catches its own exceptions, puts the text in MsgError, and
 * reports failure as false or -1 rather than throwing.
 */
using WELVAVEX.AccesoTablas;
using WELVAVEX.Mensajes;
using System;
using System.Collections.Generic;
using System.Data;

namespace WELVAVEX.Planillas
{
    public class TProvEmpleado : TManagerTable
    {
        /// <summary>
        /// Holds the current record. Readers replace this object with a new instance instead of
        /// updating it, so a reference taken before a ListKey or Listar call keeps the old values.
        /// </summary>
        public TRegProvEmpleado Cols { get; set; }
        /// <summary>
        /// Filled by Listar, which empties it first.
        /// </summary>
        public List<TRegProvEmpleado> ColsList { get; set; }
        /// <summary>
        /// MsgError starts empty and is only written on failure, so after a later success it can
        /// still hold the text of an earlier failure.
        /// </summary>
        public TProvEmpleado(Acceso_Generico pConexion) : base(pConexion)
        {
            Cols = new TRegProvEmpleado();
            ColsList = new List<TRegProvEmpleado>();
            MsgError = "";
        }

        /// <summary>
        /// Updates only Monto, on the row whose seven key columns (Empresa, Empleado, Provision,
        /// TipoPlanilla, NumNomina, Mes, Ano) all equal the values in Cols. The key columns are not
        /// changed. A false from Execute is logged through Metodos.Save_Msg under the name
        /// Modificar and copied to MsgError.
        /// </summary>
        public bool Modificar()
        {
            try
            {
                var resultado = true;
                var sql = new TUpdate(_Transaccion.Conexion);
                sql.Table = ("PL_ProvEmpleado");
                sql.SetValue("Monto", new TValue(Cols.Monto));
                sql.Where(new TField("Empresa"), OperadoresFiltros.Igual, new TValue(Cols.Empresa));
                sql.Where(new TField("Empleado"), OperadoresFiltros.Igual, new TValue(Cols.Empleado));
                sql.Where(new TField("Provision"), OperadoresFiltros.Igual, new TValue(Cols.Provision));
                sql.Where(new TField("TipoPlanilla"), OperadoresFiltros.Igual, new TValue(Cols.TipoPlanilla));
                sql.Where(new TField("NumNomina"), OperadoresFiltros.Igual, new TValue(Cols.NumNomina));
                sql.Where(new TField("Mes"), OperadoresFiltros.Igual, new TValue(Cols.Mes));
                sql.Where(new TField("Ano"), OperadoresFiltros.Igual, new TValue(Cols.Ano));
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
        /// Deletes using the same seven-column equality as Modificar, so every key field of Cols
        /// must be set. A key field the caller did not set still filters by whatever value it
        /// holds.
        /// </summary>
        public bool Eliminar()
        {
            try
            {
                var resultado = true;
                var sql = new TDelete(_Transaccion.Conexion);
                sql.Table = ("PL_ProvEmpleado");
                sql.Where(new TField("Empresa"), OperadoresFiltros.Igual, new TValue(Cols.Empresa));
                sql.Where(new TField("Empleado"), OperadoresFiltros.Igual, new TValue(Cols.Empleado));
                sql.Where(new TField("Provision"), OperadoresFiltros.Igual, new TValue(Cols.Provision));
                sql.Where(new TField("TipoPlanilla"), OperadoresFiltros.Igual, new TValue(Cols.TipoPlanilla));
                sql.Where(new TField("NumNomina"), OperadoresFiltros.Igual, new TValue(Cols.NumNomina));
                sql.Where(new TField("Mes"), OperadoresFiltros.Igual, new TValue(Cols.Mes));
                sql.Where(new TField("Ano"), OperadoresFiltros.Igual, new TValue(Cols.Ano));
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
        /// Looks up a single row by the full seven-column key taken from Cols. When the row is
        /// found, Cols is replaced by the row read back.
        /// </summary>
        public bool ListKey()
        {
            try
            {
                var row = new TRegProvEmpleado();
                var sql = new TQuery(_Transaccion.Conexion);
                sql.Selected(new TField("A", "Empresa"));
                sql.Selected(new TField("A", "Empleado"));
                sql.Selected(new TField("A", "Provision"));
                sql.Selected(new TField("A", "TipoPlanilla"));
                sql.Selected(new TField("A", "NumNomina"));
                sql.Selected(new TField("A", "Monto"));
                sql.Selected(new TField("A", "Mes"));
                sql.Selected(new TField("A", "Ano"));
                sql.From(new TFrom("PL_ProvEmpleado", "A", true));
                sql.Where(new TField("A", "Empresa"), OperadoresFiltros.Igual, new TValue(Cols.Empresa));
                sql.Where(new TField("A", "Empleado"), OperadoresFiltros.Igual, new TValue(Cols.Empleado));
                sql.Where(new TField("A", "Provision"), OperadoresFiltros.Igual, new TValue(Cols.Provision));
                sql.Where(new TField("A", "TipoPlanilla"), OperadoresFiltros.Igual, new TValue(Cols.TipoPlanilla));
                sql.Where(new TField("A", "NumNomina"), OperadoresFiltros.Igual, new TValue(Cols.NumNomina));
                sql.Where(new TField("A", "Mes"), OperadoresFiltros.Igual, new TValue(Cols.Mes));
                sql.Where(new TField("A", "Ano"), OperadoresFiltros.Igual, new TValue(Cols.Ano));
                if (sql.Open())
                {
                    if (sql.RowCount > 0)
                    {
                        // Record_Load reads Tables[0].Rows[0], so this result must become the
                        // first table of _Data. The RowCount check above ensures that Rows[0]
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
        /// Inserts one row with all eight columns taken from Cols. No key value is generated here,
        /// so Cols must already carry the complete key.
        /// </summary>
        public bool Guardar()
        {
            try
            {
                var resultado = true;
                var sql = new TInsert(_Transaccion.Conexion);
                sql.Table = ("PL_ProvEmpleado");
                sql.Into("Empresa", new TValue(Cols.Empresa));
                sql.Into("Empleado", new TValue(Cols.Empleado));
                sql.Into("Provision", new TValue(Cols.Provision));
                sql.Into("TipoPlanilla", new TValue(Cols.TipoPlanilla));
                sql.Into("NumNomina", new TValue(Cols.NumNomina));
                sql.Into("Monto", new TValue(Cols.Monto));
                sql.Into("Mes", new TValue(Cols.Mes));
                sql.Into("Ano", new TValue(Cols.Ano));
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
        /// Each of Empresa, Empleado, Provision, TipoPlanilla and NumNomina is applied only when it
        /// is greater than zero, so zero or a negative value means no restriction. Mes and Ano
        /// cannot be filtered here. For example, Empresa = 3 with the other four at 0 returns every
        /// row of Empresa 3 for all months and years. No ordering is requested.
        /// </summary>
        public bool Listar(ParamFilter pParam)
        {
            try
            {
                var Lista = new List<TRegProvEmpleado>();
                var sql = new TQuery(_Transaccion.Conexion);
                sql.Selected(new TField("A", "Empresa"));
                sql.Selected(new TField("A", "Empleado"));
                sql.Selected(new TField("A", "Provision"));
                sql.Selected(new TField("A", "TipoPlanilla"));
                sql.Selected(new TField("A", "NumNomina"));
                sql.Selected(new TField("A", "Monto"));
                sql.Selected(new TField("A", "Mes"));
                sql.Selected(new TField("A", "Ano"));
                sql.From(new TFrom("PL_ProvEmpleado", "A", true));
                if (pParam.Empresa > 0)
                {
                    sql.Where(new TField("A", "Empresa"), OperadoresFiltros.Igual, new TValue(pParam.Empresa));
                }
                if (pParam.Empleado > 0)
                {
                    sql.Where(new TField("A", "Empleado"), OperadoresFiltros.Igual, new TValue(pParam.Empleado));
                }
                if (pParam.Provision > 0)
                {
                    sql.Where(new TField("A", "Provision"), OperadoresFiltros.Igual, new TValue(pParam.Provision));
                }
                if (pParam.TipoPlanilla > 0)
                {
                    sql.Where(new TField("A", "TipoPlanilla"), OperadoresFiltros.Igual, new TValue(pParam.TipoPlanilla));
                }
                if (pParam.NumNomina > 0)
                {
                    sql.Where(new TField("A", "NumNomina"), OperadoresFiltros.Igual, new TValue(pParam.NumNomina));
                }
                if (sql.Open())
                {
                    // With zero rows, MsgError gets a fixed text and nothing is logged. ColsList
                    // and Cols keep whatever an earlier call left in them.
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
        /// Record_Col returns a fresh object for each row, so the list entries are distinct
        /// objects. Cols ends up holding the last row.
        /// </summary>
        private void Record_Load_List()
        {
            ColsList.Clear();
            foreach (DataRow dr in _Data.Tables[0].Rows)
            {
                var row = new TRegProvEmpleado();
                row = Record_Col(dr);
                ColsList.Add(row);
            }
        }

        private void Record_Load()
        {
            Cols = new TRegProvEmpleado();
            Cols = Record_Col(_Data.Tables[0].Rows[0]);
        }

        /// <summary>
        /// Converts one DataRow by column name and also stores the result in Cols. Field&lt;int&gt;
        /// and Field&lt;decimal&gt; throw InvalidCastException on DBNull, so a null in any of these
        /// columns makes the calling ListKey or Listar fall into its catch block and return false.
        /// </summary>
        private TRegProvEmpleado Record_Col(DataRow pItem)
        {
            Cols = new TRegProvEmpleado();
            Cols.Empresa = pItem.Field<int>("Empresa");
            Cols.Empleado = pItem.Field<int>("Empleado");
            Cols.Provision = pItem.Field<int>("Provision");
            Cols.TipoPlanilla = pItem.Field<int>("TipoPlanilla");
            Cols.NumNomina = pItem.Field<int>("NumNomina");
            Cols.Monto = pItem.Field<decimal>("Monto");
            Cols.Mes = pItem.Field<int>("Mes");
            Cols.Ano = pItem.Field<int>("Ano");
            return Cols;
        }

        /// <summary>
        /// Runs the stored procedure PL_Consecutivo with no parameters. It returns the int in the
        /// first column of the first result row, or -1 when Execute fails or an exception is
        /// raised.
        /// </summary>
        public int Next_Identity()
        {
            try
            {
                var result = -1;
                var sql = new TStoreProcedure(_Transaccion.Conexion);
                sql.ResultData = true;
                sql.SpName = "PL_Consecutivo";
                if (sql.Execute())
                {
                    // The result is kept in _Data under the name Consecutivo. An older table with
                    // that name is removed first because DataTableCollection.Add throws
                    // DuplicateNameException on a repeated name.
                    sql.Data.TableName = "Consecutivo";
                    if (_Data.Tables.Contains("Consecutivo"))
                    {
                        _Data.Tables.Remove("Consecutivo");
                    }
                    _Data.Tables.Add(sql.Data);
                    // An empty result makes Rows[0] throw, and DBNull makes Field<int> throw. Both
                    // cases land in the catch block and yield -1.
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
