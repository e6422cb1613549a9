/*
 * Reads and writes rows of the Pl_ChequesGenDetalle table, whose key is Empresa, Empleado,
 * TipoPlanilla, NumNomina, TipoCheque and Linea. The insert, update, delete and single-row read
 * all take their key and values from the shared Cols record, so a caller fills Cols first and then
 * calls the method. ListKey and Listar put query results into the inherited _Data set, and
 * Record_Col maps those rows into Cols or ColsList. The data methods catch exceptions and report
 * failure by returning false (or -1) with the text in MsgError.
 */
using WELVAVEX.AccesoDatos;
using WELVAVEX.AccesoTablas;
using WELVAVEX.Comunicaciones;
using WELVAVEX.Mensajes;
using System;
using System.Collections.Generic;
using System.Data;
namespace WELVAVEX.Planillas
{
    public class TPLChequesGenDetalle : TManagerTable
    {
        /// <summary>
        /// Works as input and output. Callers set key and value fields here before a write or
        /// ListKey, and Record_Col replaces the instance whenever rows are loaded.
        /// </summary>
        public TRegPLChequesGenDetalle Cols { get; set; }
        /// <summary>
        /// Filled by Listar through Record_Load_List with one record per returned row.
        /// </summary>
        public List<TRegPLChequesGenDetalle> ColsList { get; set; }
        /// <summary>
        /// Cols and ColsList are created here so the methods can read them before anything is
        /// loaded, and MsgError starts empty.
        /// </summary>
        public TPLChequesGenDetalle(Acceso_Generico pConexion) : base(pConexion)
        {
            this.Cols = new TRegPLChequesGenDetalle();
            this.ColsList = new List<TRegPLChequesGenDetalle>();
            base.MsgError = "";
        }


        /// <summary>
        /// Updates the non-key columns of the single row whose full six-part key matches Cols, and
        /// returns false with MsgError set if the statement fails.
        /// </summary>
        public bool Modificar()
        {
            try
            {
                Boolean Result = true;
                TUpdate Script = new TUpdate(_Transaccion.Conexion);

                Script.Table = $"Pl_ChequesGenDetalle";

                Script.SetValue("CtaContable", new TValue(Cols.CtaContable));
                Script.SetValue("Descripcion", new TValue(Cols.Descripcion));
                Script.SetValue("Credito", new TValue(Cols.Credito));
                Script.SetValue("Monto", new TValue(Cols.Monto));
                Script.SetValue("Centro_Costo", new TValue(Cols.Centro_Costo));

                // The key columns are used only as filters and are never changed. Editing a key
                // field in Cols therefore points the update at a different row rather than
                // renaming the current one.
                Script.Where(new TField("Empresa"), OperadoresFiltros.Igual, new TValue(Cols.Empresa));
                Script.Where(new TField("Empleado"), OperadoresFiltros.Igual, new TValue(Cols.Empleado));
                Script.Where(new TField("TipoPlanilla"), OperadoresFiltros.Igual, new TValue(Cols.TipoPlanilla));
                Script.Where(new TField("NumNomina"), OperadoresFiltros.Igual, new TValue(Cols.NumNomina));
                Script.Where(new TField("TipoCheque"), OperadoresFiltros.Igual, new TValue(Cols.TipoCheque));
                Script.Where(new TField("Linea"), OperadoresFiltros.Igual, new TValue(Cols.Linea));
                // These values are added after the filters, but they still join the update because
                // nothing runs until Execute.
                Script.SetValue("Centro_Costo2", new TValue(Cols.Centro_Costo2));
                Script.SetValue("Centro_Costo3", new TValue(Cols.Centro_Costo3));
                Script.SetValue("Centro_Costo4", new TValue(Cols.Centro_Costo4));
                Script.SetValue("Centro_Costo5", new TValue(Cols.Centro_Costo5));


                if (Script.Execute() == false)
                {
                    // Save_Msg logs the error under the method label, and MsgError keeps the same
                    // text for the caller.
                    Metodos.Save_Msg(this, Script.MSG_Error, "Modificar");
                    base.MsgError = Script.MSG_Error;
                    Result = false;
                }

                return Result;
            }
            catch (Exception Ex)
            {
                Metodos.Save_Msg(this, Ex.Message, "Modificar");
                base.MsgError = Ex.Message;
                return false;
            }
        }

        /// <summary>
        /// Deletes one line of a check, because Linea is included in the filter.
        /// </summary>
        public bool EliminarLinea()
        {
            try
            {
                Boolean Result = true;
                TDelete Script = new TDelete(_Transaccion.Conexion);

                Script.Table = $"Pl_ChequesGenDetalle";

                Script.Where(new TField("Empresa"), OperadoresFiltros.Igual, new TValue(Cols.Empresa));
                Script.Where(new TField("Empleado"), OperadoresFiltros.Igual, new TValue(Cols.Empleado));
                Script.Where(new TField("TipoPlanilla"), OperadoresFiltros.Igual, new TValue(Cols.TipoPlanilla));
                Script.Where(new TField("NumNomina"), OperadoresFiltros.Igual, new TValue(Cols.NumNomina));
                Script.Where(new TField("TipoCheque"), OperadoresFiltros.Igual, new TValue(Cols.TipoCheque));
                Script.Where(new TField("Linea"), OperadoresFiltros.Igual, new TValue(Cols.Linea));

                if (Script.Execute() == false)
                {
                    // Logged under the same "Eliminar" label as Eliminar, so these log entries do
                    // not show which of the two deletes failed.
                    Metodos.Save_Msg(this, Script.MSG_Error, "Eliminar");
                    base.MsgError = Script.MSG_Error;
                    Result = false;
                }

                return Result;
            }
            catch (Exception Ex)
            {
                Metodos.Save_Msg(this, Ex.Message, "Eliminar");
                base.MsgError = Ex.Message;
                return false;
            }
        }

        public bool Eliminar()
        {
            try
            {
                Boolean Result = true;
                TDelete Script = new TDelete(_Transaccion.Conexion);

                Script.Table = $"Pl_ChequesGenDetalle";

                Script.Where(new TField("Empresa"), OperadoresFiltros.Igual, new TValue(Cols.Empresa));
                Script.Where(new TField("Empleado"), OperadoresFiltros.Igual, new TValue(Cols.Empleado));
                Script.Where(new TField("TipoPlanilla"), OperadoresFiltros.Igual, new TValue(Cols.TipoPlanilla));
                Script.Where(new TField("NumNomina"), OperadoresFiltros.Igual, new TValue(Cols.NumNomina));
                Script.Where(new TField("TipoCheque"), OperadoresFiltros.Igual, new TValue(Cols.TipoCheque));

                if (Script.Execute() == false)
                {
                    Metodos.Save_Msg(this, Script.MSG_Error, "Eliminar");
                    base.MsgError = Script.MSG_Error;
                    Result = false;
                }

                return Result;
            }
            catch (Exception Ex)
            {
                Metodos.Save_Msg(this, Ex.Message, "Eliminar");
                base.MsgError = Ex.Message;
                return false;
            }
        }
        /// <summary>
        /// Loads the single row matching the full key in Cols. On success, Cols holds the stored
        /// values of that row.
        /// </summary>
        public bool ListKey()
        {
            try
            {

                TRegPLChequesGenDetalle Reg = new TRegPLChequesGenDetalle();
                TQuery Qry = new TQuery(_Transaccion.Conexion);

                Qry.Selected(new TField("A", "Empresa"));
                Qry.Selected(new TField("A", "Empleado"));
                Qry.Selected(new TField("A", "TipoPlanilla"));
                Qry.Selected(new TField("A", "NumNomina"));
                Qry.Selected(new TField("A", "TipoCheque"));
                Qry.Selected(new TField("A", "Linea"));
                Qry.Selected(new TField("A", "CtaContable"));
                Qry.Selected(new TField("A", "Descripcion"));
                Qry.Selected(new TField("A", "Credito"));
                Qry.Selected(new TField("A", "Monto"));
                Qry.Selected(new TField("A", "Centro_Costo"));
                Qry.Selected(new TField("A", "Centro_Costo2"));
                Qry.Selected(new TField("A", "Centro_Costo3"));
                Qry.Selected(new TField("A", "Centro_Costo4"));
                Qry.Selected(new TField("A", "Centro_Costo5"));
                Qry.From(new TFrom($"Pl_ChequesGenDetalle", "A", true));

                Qry.Where(new TField("A", "Empresa"), OperadoresFiltros.Igual, new TValue(Cols.Empresa));
                Qry.Where(new TField("A", "Empleado"), OperadoresFiltros.Igual, new TValue(Cols.Empleado));
                Qry.Where(new TField("A", "TipoPlanilla"), OperadoresFiltros.Igual, new TValue(Cols.TipoPlanilla));
                Qry.Where(new TField("A", "NumNomina"), OperadoresFiltros.Igual, new TValue(Cols.NumNomina));
                Qry.Where(new TField("A", "TipoCheque"), OperadoresFiltros.Igual, new TValue(Cols.TipoCheque));
                Qry.Where(new TField("A", "Linea"), OperadoresFiltros.Igual, new TValue(Cols.Linea));

                // A false Open means the query itself failed, which leads to the error path after
                // this block. An open query with no rows is handled separately.
                if (Qry.Open())
                {
                    // Zero rows returns false with a "not found" log entry.
                    if (Qry.RowCount > 0)
                    {
                        _Eof = false;
                        Clear();
                        _Data.Tables.Add(Qry.Data);
                        // Record_Load copies the first row into Cols, overwriting the key values
                        // the caller set with the stored ones.
                        Record_Load();
                        return true;
                    }
                    else
                    {
                        Metodos.Save_Msg(this, "No se encontró el registro", "ListKey");
                        base.MsgError = Qry.MSG_Error;
                        return false;
                    }
                }
                Metodos.Save_Msg(this, Qry.MSG_Error, "ListKey");
                base.MsgError = Qry.MSG_Error;
                return false;
            }
            catch (Exception Ex)
            {
                Metodos.Save_Msg(this, Ex.Message, "ListKey");
                base.MsgError = Ex.Message;
                return false;
            }
        }

        /// <summary>
        /// Inserts all fifteen columns from Cols. Linea comes from the caller, and nothing here
        /// checks whether a row with the same key already exists.
        /// </summary>
        public bool Guardar()
        {
            try
            {
                bool Result = true;
                TInsert Script = new TInsert(_Transaccion.Conexion);
                Script.Table = $"Pl_ChequesGenDetalle";
                Script.Into("Empresa", new TValue(Cols.Empresa));
                Script.Into("Empleado", new TValue(Cols.Empleado));
                Script.Into("TipoPlanilla", new TValue(Cols.TipoPlanilla));
                Script.Into("NumNomina", new TValue(Cols.NumNomina));
                Script.Into("TipoCheque", new TValue(Cols.TipoCheque));
                Script.Into("Linea", new TValue(Cols.Linea));
                Script.Into("CtaContable", new TValue(Cols.CtaContable));
                Script.Into("Descripcion", new TValue(Cols.Descripcion));
                Script.Into("Credito", new TValue(Cols.Credito));
                Script.Into("Monto", new TValue(Cols.Monto));
                Script.Into("Centro_Costo", new TValue(Cols.Centro_Costo));
                Script.Into("Centro_Costo2", new TValue(Cols.Centro_Costo2));
                Script.Into("Centro_Costo3", new TValue(Cols.Centro_Costo3));
                Script.Into("Centro_Costo4", new TValue(Cols.Centro_Costo4));
                Script.Into("Centro_Costo5", new TValue(Cols.Centro_Costo5));


                if (Script.Execute() == false)
                {
                    Metodos.Save_Msg(this, Script.MSG_Error, "Guardar");
                    base.MsgError = Script.MSG_Error;
                    Result = false;
                }

                return Result;
            }
            catch (Exception Ex)
            {
                Metodos.Save_Msg(this, Ex.Message, "Guardar");
                base.MsgError = Ex.Message;
                return false;
            }
        }

        /// <summary>
        /// Lists rows filtered only by the pParam fields that are greater than zero, and fills
        /// ColsList when rows come back.
        /// </summary>
        public bool Listar(ParamFilter pParam)
        {
            try
            {

                List<TRegPLChequesGenDetalle> Regs = new List<TRegPLChequesGenDetalle>();
                TQuery Qry = new TQuery(_Transaccion.Conexion);

                Qry.Selected(new TField("A", "Empresa"));
                Qry.Selected(new TField("A", "Empleado"));
                Qry.Selected(new TField("A", "TipoPlanilla"));
                Qry.Selected(new TField("A", "NumNomina"));
                Qry.Selected(new TField("A", "TipoCheque"));
                Qry.Selected(new TField("A", "Linea"));
                Qry.Selected(new TField("A", "CtaContable"));
                Qry.Selected(new TField("A", "Descripcion"));
                Qry.Selected(new TField("A", "Credito"));
                Qry.Selected(new TField("A", "Monto"));
                Qry.Selected(new TField("A", "Centro_Costo"));
                Qry.Selected(new TField("A", "Centro_Costo2"));
                Qry.Selected(new TField("A", "Centro_Costo3"));
                Qry.Selected(new TField("A", "Centro_Costo4"));
                Qry.Selected(new TField("A", "Centro_Costo5"));
                Qry.From(new TFrom($"Pl_ChequesGenDetalle", "A", true));

                // A zero or negative value drops that filter. For example, Empresa = 1 with every
                // other field 0 returns all detail lines for company 1.
                if (pParam.Empresa > 0) { Qry.Where(new TField("A", "Empresa"), OperadoresFiltros.Igual, new TValue(pParam.Empresa)); }
                if (pParam.Empleado > 0) { Qry.Where(new TField("A", "Empleado"), OperadoresFiltros.Igual, new TValue(pParam.Empleado)); }
                if (pParam.TipoPlanilla > 0) { Qry.Where(new TField("A", "TipoPlanilla"), OperadoresFiltros.Igual, new TValue(pParam.TipoPlanilla)); }
                if (pParam.NumNomina > 0) { Qry.Where(new TField("A", "NumNomina"), OperadoresFiltros.Igual, new TValue(pParam.NumNomina)); }
                // The TipoDoc parameter filters the TipoCheque column. Linea is never filtered, so
                // every line of each matching check is returned.
                if (pParam.TipoDoc > 0) { Qry.Where(new TField("A", "TipoCheque"), OperadoresFiltros.Igual, new TValue(pParam.TipoDoc)); }

                if (Qry.Open())
                {
                    if (Qry.RowCount > 0)
                    {
                        _Eof = false;
                        Clear();
                        _Data.Tables.Add(Qry.Data);
                        Record_Load_List();
                        return true;
                    }
                    else
                    {
                        // An empty result is not logged, and ColsList keeps whatever an earlier
                        // call left in it.
                        base.MsgError = "No hay datos por mostrar";
                        return false;
                    }
                }
                Metodos.Save_Msg(this, Qry.MSG_Error, "Listar");
                base.MsgError = Qry.MSG_Error;
                return false;
            }
            catch (Exception Ex)
            {
                Metodos.Save_Msg(this, Ex.Message, "Listar");
                base.MsgError = Ex.Message;
                return false;
            }
        }

        /// <summary>
        /// Rebuilds ColsList from the first table in _Data, adding one record per row in row order.
        /// </summary>
        private void Record_Load_List()
        {
            this.ColsList.Clear();
            foreach (DataRow Item in _Data.Tables[0].Rows)
            {
                TRegPLChequesGenDetalle Reg = new TRegPLChequesGenDetalle();
                // Record_Col creates a new Cols object for each row and returns it, so each list
                // entry is a separate object. After the loop, Cols is the same object as the last
                // entry.
                Reg = Record_Col(Item);
                this.ColsList.Add(Reg);
            }
        }

        /// <summary>
        /// Sets Cols from the first row of the first table in _Data. ListKey calls it only after
        /// checking that at least one row exists.
        /// </summary>
        private void Record_Load()
        {
            Cols = new TRegPLChequesGenDetalle();
            Cols = Record_Col(_Data.Tables[0].Rows[0]);
        }

        /// <summary>
        /// Maps one row into a new record, assigns it to this.Cols and returns it. As a result,
        /// every mapping also changes the current Cols.
        /// </summary>
        private TRegPLChequesGenDetalle Record_Col(DataRow pItem)
        {
            this.Cols = new TRegPLChequesGenDetalle();
            // Field<int> throws on a database null for these value-type columns. Within ListKey
            // and Listar, that exception is caught and the call returns false.
            this.Cols.Empresa = pItem.Field<int>("Empresa");
            this.Cols.Empleado = pItem.Field<int>("Empleado");
            this.Cols.TipoPlanilla = pItem.Field<int>("TipoPlanilla");
            this.Cols.NumNomina = pItem.Field<int>("NumNomina");
            this.Cols.TipoCheque = pItem.Field<int>("TipoCheque");
            this.Cols.Linea = pItem.Field<int>("Linea");
            this.Cols.CtaContable = pItem.Field<int>("CtaContable");
            // Descripcion is a string, so a null value passes through as null.
            this.Cols.Descripcion = pItem.Field<string>("Descripcion");
            this.Cols.Credito = pItem.Field<Boolean>("Credito");
            this.Cols.Monto = pItem.Field<decimal>("Monto");
            this.Cols.Centro_Costo = pItem.Field<int>("Centro_Costo");
            // The default of 0 applies only when the column is missing from the table. A column
            // that is present but null still goes through Field<int> and throws.
            this.Cols.Centro_Costo2 = pItem.Table.Columns.Contains("Centro_Costo2") ? pItem.Field<int>("Centro_Costo2") : 0;
            this.Cols.Centro_Costo3 = pItem.Table.Columns.Contains("Centro_Costo3") ? pItem.Field<int>("Centro_Costo3") : 0;
            this.Cols.Centro_Costo4 = pItem.Table.Columns.Contains("Centro_Costo4") ? pItem.Field<int>("Centro_Costo4") : 0;
            this.Cols.Centro_Costo5 = pItem.Table.Columns.Contains("Centro_Costo5") ? pItem.Field<int>("Centro_Costo5") : 0;
            return this.Cols;
        }
        /// <summary>
        /// Runs the PL_Consecutivo stored procedure and returns the integer in the first column of
        /// its first row, or -1 on any failure. Callers must treat -1 as an error value.
        /// </summary>
        public int Next_Identity()
        {
            try
            {
                int Result = -1;
                WELVAVEX.AccesoDatos.TStoreProcedure Script = new WELVAVEX.AccesoDatos.TStoreProcedure(_Transaccion.Conexion);
                Script.ResultData = true;
                Script.SpName = "PL_Consecutivo";

                if (Script.Execute())
                {
                    // The previous result set is cleared before the result table is renamed and
                    // added to _Data, so Tables[0] holds this call's rows.
                    Clear();
                    Script.Data.TableName = "Consecutivo";
                    _Data.Tables.Add(Script.Data);
                    // If the procedure returns no rows, Rows[0] throws, and the catch below turns
                    // that into -1.
                    Result = Script.Data.Rows[0].Field<Int32>(0);
                }
                else
                {
                    // A failed Execute sets MsgError but, unlike the catch path, does not call
                    // Save_Msg.
                    base.MsgError = Script.MSG_Error;
                    Result = -1;
                }

                return Result;
            }
            catch (Exception Ex)
            {
                Metodos.Save_Msg(this, Ex.Message, "Next_Identity");
                base.MsgError = Ex.Message;
                return -1;
            }
        }
    }
}
