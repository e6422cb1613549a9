/*
 * Reads and writes rows of the Pl_NotasGen table through the data-access query builders, using the
 * Cols record both as the input for writes and key lookups and as the output of a single-row read.
 * Modificar, Eliminar and ListKey all locate a row by the same five columns: Empresa, Empleado,
 * TipoPlanilla, NumNomina and TipoNota. The reads inner-join Pl_Empleados to add a computed full
 * name, load the result table into the inherited _Data set, and convert rows through Record_Col
 * into Cols or ColsList. Two stored procedures generate notes in bulk and fetch a consecutive
 * number. The operation methods catch exceptions and report failure by returning false or -1, with
 * the reason in MsgError.
 */
using System;
using WELVAVEX.AccesoTablas;
using WELVAVEX.AccesoDatos;
using System.Collections.Generic;
using System.Data;
using WELVAVEX.Mensajes;

namespace WELVAVEX.Planillas
{
    public class TPLNotasGen : TManagerTable
    {
        /// <summary>
        /// Single working record: the write methods and ListKey take their key and values from it,
        /// and ListKey and Record_Col overwrite it with loaded data.
        /// </summary>
        public TRegPLNotasGen Cols { get; set; }
        /// <summary>
        /// Filled by Listar with one entry per returned row; Record_Load_List appends to it without
        /// emptying it first.
        /// </summary>
        public List<TRegPLNotasGen> ColsList { get; set; }
        public TPLNotasGen(Acceso_Generico pConexion) : base(pConexion)
        {
            Cols = new TRegPLNotasGen();
            ColsList = new List<TRegPLNotasGen>();
            MsgError = "";
        }

        /// <summary>
        /// Sets CtaBancaria, Fecha, Monto, Concepto and FechaCierre on the row whose five key
        /// columns match Cols. The key columns appear only in the filter and are not updated here.
        /// </summary>
        public bool Modificar()
        {
            try
            {
                bool result = true;
                TUpdate qry = new TUpdate(_Transaccion.Conexion);
                qry.Table = "Pl_NotasGen";
                qry.SetValue("CtaBancaria", new TValue(Cols.CtaBancaria));
                qry.SetValue("Fecha", new TValue(Cols.Fecha));
                qry.SetValue("Monto", new TValue(Cols.Monto));
                qry.SetValue("Concepto", new TValue(Cols.Concepto));
                qry.SetValue("FechaCierre", new TValue(Cols.FechaCierre));
                qry.Where(new TField("Empresa"), OperadoresFiltros.Igual, new TValue(Cols.Empresa));
                qry.Where(new TField("Empleado"), OperadoresFiltros.Igual, new TValue(Cols.Empleado));
                qry.Where(new TField("TipoPlanilla"), OperadoresFiltros.Igual, new TValue(Cols.TipoPlanilla));
                qry.Where(new TField("NumNomina"), OperadoresFiltros.Igual, new TValue(Cols.NumNomina));
                qry.Where(new TField("TipoNota"), OperadoresFiltros.Igual, new TValue(Cols.TipoNota));

                // A builder failure is both logged through Save_Msg and copied to MsgError, so
                // callers only need the return value and MsgError.
                if (!qry.Execute())
                {
                    Metodos.Save_Msg(this, qry.MSG_Error, "Modificar");
                    MsgError = qry.MSG_Error;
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
        /// Deletes by the same five-column key as Modificar and ListKey, so Cols must hold all five
        /// key values before the call.
        /// </summary>
        public bool Eliminar()
        {
            try
            {
                bool result = true;
                TDelete qry = new TDelete(_Transaccion.Conexion);
                qry.Table = "Pl_NotasGen";
                qry.Where(new TField("Empresa"), OperadoresFiltros.Igual, new TValue(Cols.Empresa));
                qry.Where(new TField("Empleado"), OperadoresFiltros.Igual, new TValue(Cols.Empleado));
                qry.Where(new TField("TipoPlanilla"), OperadoresFiltros.Igual, new TValue(Cols.TipoPlanilla));
                qry.Where(new TField("NumNomina"), OperadoresFiltros.Igual, new TValue(Cols.NumNomina));
                qry.Where(new TField("TipoNota"), OperadoresFiltros.Igual, new TValue(Cols.TipoNota));

                if (!qry.Execute())
                {
                    Metodos.Save_Msg(this, qry.MSG_Error, "Eliminar");
                    MsgError = qry.MSG_Error;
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
        /// Loads one row by the full five-column key into Cols, with NomCompleto filled from the
        /// joined employee. Because the join is inner, a note whose Empresa and Empleado have no
        /// match in Pl_Empleados is reported as not found. Unlike Listar, this join does not filter
        /// on employee Estado.
        /// </summary>
        public bool ListKey()
        {
            try
            {
                TRegPLNotasGen row = new TRegPLNotasGen();

                TJoin Join = new TJoin(TTipoJoin.Inner, "Pl_Empleados", "E");
                Join.Where(new TField("E", "Empresa"), OperadoresFiltros.Igual, new TField("A", "Empresa"));
                Join.Where(new TField("E", "Empleado"), OperadoresFiltros.Igual, new TField("A", "Empleado"));

                TQuery qry = new TQuery(_Transaccion.Conexion);
                qry.Selected(new TField("A", "Empresa"));
                qry.Selected(new TField("A", "Empleado"));
                qry.Selected(new TField("A", "TipoPlanilla"));
                qry.Selected(new TField("A", "NumNomina"));
                qry.Selected(new TField("A", "TipoNota"));
                qry.Selected(new TField("A", "CtaBancaria"));
                qry.Selected(new TField("A", "Fecha"));
                qry.Selected(new TField("A", "Monto"));
                qry.Selected(new TField("A", "Concepto"));
                qry.Selected(new TField("A", "FechaCierre"));
                // NomCompleto is built from trimmed Apellido1 and Apellido2 joined by a space,
                // then joined with trimmed Nombre by another space; for example, the values "A1",
                // "A2" and "N" give "A1 A2 N".
                qry.Selected(new TConcat(
                                    new TConcat(
                                        new TTrim(new TField("E", "Apellido1")), new TTrim(new TField("E", "Apellido2"))
                                        , " ")
                                    , new TTrim(new TField("E", "Nombre")),
                                    "NomCompleto"
                                    , " "
                              )
                );
                qry.From(new TFrom("Pl_NotasGen", "A", true));
                qry.From(Join);

                qry.Where(new TField("A", "Empresa"), OperadoresFiltros.Igual, new TValue(Cols.Empresa));
                qry.Where(new TField("A", "Empleado"), OperadoresFiltros.Igual, new TValue(Cols.Empleado));
                qry.Where(new TField("A", "TipoPlanilla"), OperadoresFiltros.Igual, new TValue(Cols.TipoPlanilla));
                qry.Where(new TField("A", "NumNomina"), OperadoresFiltros.Igual, new TValue(Cols.NumNomina));
                qry.Where(new TField("A", "TipoNota"), OperadoresFiltros.Igual, new TValue(Cols.TipoNota));

                // Open can succeed with zero rows, so the row count is checked separately. Only
                // the non-empty case touches _Data and Cols, so nothing is replaced when the
                // record is not found.
                if (qry.Open())
                {
                    if (qry.RowCount > 0)
                    {
                        _Eof = false;
                        Clear();
                        _Data.Tables.Add(qry.Data);
                        // Record_Load reads the first table of _Data, so it relies on the table
                        // added just above sitting at index 0 after Clear.
                        Record_Load();
                        return true;
                    }
                    else
                    {
                        Metodos.Save_Msg(this, "No se encontró el registro", "ListKey");
                        MsgError = qry.MSG_Error;
                        return false;
                    }

                }
                else
                {
                    Metodos.Save_Msg(this, qry.MSG_Error, "ListKey");
                    MsgError = qry.MSG_Error;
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
        /// Inserts all ten stored columns from Cols. NomCompleto is produced only by the reads and
        /// is not written.
        /// </summary>
        public bool Guardar()
        {
            try
            {
                bool Result = true;
                TInsert qry = new TInsert(_Transaccion.Conexion);
                qry.Table = "Pl_NotasGen";
                qry.Into("Empresa", new TValue(Cols.Empresa));
                qry.Into("Empleado", new TValue(Cols.Empleado));
                qry.Into("TipoPlanilla", new TValue(Cols.TipoPlanilla));
                qry.Into("NumNomina", new TValue(Cols.NumNomina));
                qry.Into("TipoNota", new TValue(Cols.TipoNota));
                qry.Into("CtaBancaria", new TValue(Cols.CtaBancaria));
                qry.Into("Fecha", new TValue(Cols.Fecha));
                qry.Into("Monto", new TValue(Cols.Monto));
                qry.Into("Concepto", new TValue(Cols.Concepto));
                qry.Into("FechaCierre", new TValue(Cols.FechaCierre));

                if (!qry.Execute())
                {
                    Metodos.Save_Msg(this, qry.MSG_Error, "Guardar");
                    MsgError = qry.MSG_Error;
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
        /// Each ParamFilter value becomes a condition only when it is greater than zero, so zero
        /// leaves that column unfiltered. For example, Empresa 1 with every other value 0 returns
        /// all qualifying notes of company 1. TipoDoc is compared against the TipoNota column.
        /// </summary>
        public bool Listar(ParamFilter pParam)
        {
            try
            {
                List<TRegPLNotasGen> list = new List<TRegPLNotasGen>();

                TJoin Join = new TJoin(TTipoJoin.Inner, "Pl_Empleados", "E");
                Join.Where(new TField("E", "Empresa"), OperadoresFiltros.Igual, new TField("A", "Empresa"));
                Join.Where(new TField("E", "Empleado"), OperadoresFiltros.Igual, new TField("A", "Empleado"));
                // Notes of employees whose Estado equals "I" are left out of the list.
                Join.Where(new TField("E", "Estado"), OperadoresFiltros.Diferente, new TValue("I"));

                TQuery qry = new TQuery(_Transaccion.Conexion);
                qry.Selected(new TField("A", "Empresa"));
                qry.Selected(new TField("A", "Empleado"));
                qry.Selected(new TField("A", "TipoPlanilla"));
                qry.Selected(new TField("A", "NumNomina"));
                qry.Selected(new TField("A", "TipoNota"));
                qry.Selected(new TField("A", "CtaBancaria"));
                qry.Selected(new TField("A", "Fecha"));
                qry.Selected(new TField("A", "Monto"));
                qry.Selected(new TField("A", "Concepto"));
                qry.Selected(new TField("A", "FechaCierre"));
                qry.Selected(new TConcat(
                                    new TConcat(
                                        new TTrim(new TField("E", "Apellido1")), new TTrim(new TField("E", "Apellido2"))
                                        , " ")
                                    , new TTrim(new TField("E", "Nombre")),
                                    "NomCompleto"
                                    , " "
                              )
                );
                qry.From(new TFrom("Pl_NotasGen", "A", true));
                qry.From(Join);

                if (pParam.Empresa > 0)
                {
                    qry.Where(new TField("A", "Empresa"), OperadoresFiltros.Igual, new TValue(pParam.Empresa));
                }
                if (pParam.Empleado > 0)
                {
                    qry.Where(new TField("A", "Empleado"), OperadoresFiltros.Igual, new TValue(pParam.Empleado));
                }
                if (pParam.TipoPlanilla > 0)
                {
                    qry.Where(new TField("A", "TipoPlanilla"), OperadoresFiltros.Igual, new TValue(pParam.TipoPlanilla));
                }
                if (pParam.NumNomina > 0)
                {
                    qry.Where(new TField("A", "NumNomina"), OperadoresFiltros.Igual, new TValue(pParam.NumNomina));
                }
                if (pParam.TipoDoc > 0)
                {
                    qry.Where(new TField("A", "TipoNota"), OperadoresFiltros.Igual, new TValue(pParam.TipoDoc));
                }
                if (pParam.CtaBancaria > 0)
                {
                    qry.Where(new TField("A", "CtaBancaria"), OperadoresFiltros.Igual, new TValue(pParam.CtaBancaria));
                }

                // These two conditions apply whatever pParam holds: only notes with a positive
                // Monto and no FechaCierre are listed.
                qry.Where(new TField("A", "Monto"), OperadoresFiltros.Mayor, new TValue(0));

                qry.Where(new TField("A", "FechaCierre"), OperadoresFiltros.Es_Nulo, null);

                // Sorting by the computed alias uses an empty table prefix because NomCompleto is
                // not a column of either table. Rows are ordered by name, then NumNomina, then
                // Fecha.
                qry.OrdenBy(new TField("", "NomCompleto"), TipoOrden.Ascendente);
                qry.OrdenBy(new TField("A", "NumNomina"), TipoOrden.Ascendente);
                qry.OrdenBy(new TField("A", "Fecha"), TipoOrden.Ascendente);

                if (qry.Open())
                {
                    if (qry.RowCount > 0)
                    {
                        _Eof = false;
                        Clear();
                        _Data.Tables.Add(qry.Data);
                        Record_Load_List();
                        return true;
                    }
                    else
                    {
                        // An empty result is not logged through Save_Msg and only sets MsgError.
                        // Both this case and a query error return false, so callers can tell them
                        // apart only by the message.
                        MsgError = "No hay datos por mostrar";
                        return false;
                    }

                }
                else
                {
                    Metodos.Save_Msg(this, qry.MSG_Error, "Listar");
                    MsgError = qry.MSG_Error;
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
        /// Runs PL_GenNotas without expecting a result table. It passes eleven values from Cols
        /// plus the current time as positional inputs, so their order must match the procedure's
        /// parameter order. Cols.Empleado is not among them.
        /// </summary>
        public bool GenerarNotasPlanilla()
        {
            try
            {
                TStoreProcedure sp = new TStoreProcedure(_Transaccion.Conexion);
                sp.ResultData = false;
                sp.SpName = "PL_GenNotas";

                sp.Param(new TValue(Cols.Empresa), TTipoParamSP.Input);
                sp.Param(new TValue(Cols.TipoPlanilla), TTipoParamSP.Input);
                sp.Param(new TValue(Cols.NumNomina), TTipoParamSP.Input);
                sp.Param(new TValue(Cols.TipoNota), TTipoParamSP.Input);
                sp.Param(new TValue(Cols.CtaBancaria), TTipoParamSP.Input);
                sp.Param(new TValue(Cols.CtaContable), TTipoParamSP.Input);
                sp.Param(new TValue(Cols.Centro_Costo), TTipoParamSP.Input);
                sp.Param(new TValue(Cols.Centro_Costo2), TTipoParamSP.Input);
                sp.Param(new TValue(Cols.Centro_Costo3), TTipoParamSP.Input);
                sp.Param(new TValue(Cols.Centro_Costo4), TTipoParamSP.Input);
                sp.Param(new TValue(Cols.Centro_Costo5), TTipoParamSP.Input);
                sp.Param(new TValue(DateTime.Now), TTipoParamSP.Input);

                // Unlike the other operations, this method does not call Save_Msg on failure. It
                // clears MsgError on success so that a message from an earlier call does not
                // remain.
                if (sp.Execute())
                {
                    MsgError = "";
                    return true;
                }
                else
                {
                    MsgError = sp.MSG_Error;
                    return false;
                }
            }
            catch (Exception ex)
            {
                MsgError = ex.Message;
                return false;
            }
        }

        /// <summary>
        /// Converts every row of the first table in _Data and appends it to ColsList. Because
        /// Record_Col also writes into Cols, after this loop Cols holds the last row listed.
        /// </summary>
        private void Record_Load_List()
        {
            TRegPLNotasGen row;
            foreach (DataRow item in _Data.Tables[0].Rows)
            {
                row = new TRegPLNotasGen();
                row = Record_Col(item);
                ColsList.Add(row);
            }
        }

        /// <summary>
        /// Replaces Cols with the first row of the first table in _Data. Callers reach it only
        /// after checking RowCount &gt; 0, so Rows[0] exists.
        /// </summary>
        private void Record_Load()
        {
            Cols = new TRegPLNotasGen();
            Cols = Record_Col(_Data.Tables[0].Rows[0]);
        }

        /// <summary>
        /// Builds a record from one row and also assigns it to Cols. Field&lt;T&gt; with a
        /// non-nullable type throws on a database null, so every column except Concepto,
        /// NomCompleto and FechaCierre must be non-null. FechaCierre is read as DateTime?, so a
        /// null there yields null. A thrown exception reaches the calling method's catch, which
        /// returns false.
        /// </summary>
        private TRegPLNotasGen Record_Col(DataRow pItem)
        {
            Cols = new TRegPLNotasGen();
            Cols.Empresa = pItem.Field<int>("Empresa");
            Cols.Empleado = pItem.Field<int>("Empleado");
            Cols.TipoPlanilla = pItem.Field<int>("TipoPlanilla");
            Cols.NumNomina = pItem.Field<int>("NumNomina");
            Cols.TipoNota = pItem.Field<int>("TipoNota");
            Cols.CtaBancaria = pItem.Field<int>("CtaBancaria");
            Cols.Fecha = pItem.Field<DateTime>("Fecha");
            Cols.Monto = pItem.Field<decimal>("Monto");
            Cols.Concepto = pItem.Field<string>("Concepto");
            Cols.FechaCierre = pItem.Field<DateTime?>("FechaCierre");
            Cols.NomCompleto = pItem.Field<string>("NomCompleto");
            return Cols;
        }

        /// <summary>
        /// Runs PL_Consecutivo and returns the int in the first column of its first row, or -1 when
        /// the call fails. An empty result or a null value makes the row read throw, and the catch
        /// also turns that into -1, so -1 covers each failure path.
        /// </summary>
        public int Next_Identity()
        {
            try
            {
                int result = -1;
                TStoreProcedure sp = new TStoreProcedure(_Transaccion.Conexion);
                sp.ResultData = true;
                sp.SpName = "PL_Consecutivo";

                if (sp.Execute())
                {
                    // The result table is added to _Data under the name "Consecutivo", replacing any
                    // earlier table of that name, without clearing the rest of _Data first.
                    sp.Data.TableName = "Consecutivo";
                    if (_Data.Tables.Contains("Consecutivo"))
                        _Data.Tables.Remove("Consecutivo");
                    _Data.Tables.Add(sp.Data);
                    // Field<int>(0) reads by column position, so the name the procedure gives its
                    // column does not matter here.
                    result = sp.Data.Rows[0].Field<int>(0);
                }
                else
                {
                    MsgError = sp.MSG_Error;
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
