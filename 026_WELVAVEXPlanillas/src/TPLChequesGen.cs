/*
 * Reads and writes rows of the Pl_ChequesGen table, where each row is identified by five key
 * fields: Empresa, Empleado, TipoPlanilla, NumNomina and TipoCheque. The Cols record is shared
 * state. Callers fill it before Modificar, Eliminar, Guardar, ListKey, GenerarChequesPlanilla or
 * Next_Identity, and the read methods overwrite it. Reads left-join Pl_Empleados to build an
 * employee name. They put the query result into the inherited _Data set and map each DataRow into
 * a TRegPLChequesGen through Record_Col. Each public operation reports failure through a false or
 * -1 return value plus MsgError instead of throwing.
 */
#region

using System;
using System.Collections.Generic;
using System.Data;
using WELVAVEX.AccesoDatos;
using WELVAVEX.AccesoTablas;
using WELVAVEX.Comunicaciones;
using WELVAVEX.Mensajes;

#endregion

namespace WELVAVEX.Planillas
{
    /// <summary>
    /// The transaction (_Transaccion), data set (_Data), _Eof flag and MsgError used by every
    /// method come from TManagerTable; this class only adds the Cols and ColsList records and the
    /// SQL built for Pl_ChequesGen.
    /// </summary>
    public class TPLChequesGen : TManagerTable
    {
        /// <summary>
        ///     Registro de comunicaciones de la clase
        /// </summary>
        public TRegPLChequesGen Cols { get; set; }

        /// <summary>
        ///     Lista de registros segun el campo de busqueda de la clase
        /// </summary>
        public List<TRegPLChequesGen> ColsList { get; set; }

        /// <summary>
        ///     Constructor de la clase
        /// </summary>
        /// <param name="pConexion">Conexion establecida desde la capa de seguridad</param>
        public TPLChequesGen(Acceso_Generico pConexion) : base(pConexion)
        {
            // Both start non-null, so a caller can set key fields on Cols, or read ColsList,
            // straight after construction.
            Cols = new TRegPLChequesGen();
            ColsList = new List<TRegPLChequesGen>();

            base.MsgError = "";
        }

        /// <summary>
        ///     Metodo para modificar un registro segun su llave principal
        /// </summary>
        /// <returns>true/false resultado de la operación</returns>
        public bool Modificar()
        {
            try
            {
                bool result = true;

                // Only the six non-key columns are set, so an update can never change which key a
                // row has; to change a key field, delete the row and insert it again.
                TUpdate clsSql = new TUpdate(base._Transaccion.Conexion);
                clsSql.Table = "Pl_ChequesGen";
                clsSql.SetValue("CtaBancaria", new TValue(Cols.CtaBancaria));
                clsSql.SetValue("PagarA", new TValue(Cols.PagarA));
                clsSql.SetValue("Fecha", new TValue(Cols.Fecha));
                clsSql.SetValue("Monto", new TValue(Cols.Monto));
                clsSql.SetValue("Concepto", new TValue(Cols.Concepto));
                clsSql.SetValue("FechaCierre", new TValue(Cols.FechaCierre));

                // These five conditions are the full key, so they must match the same fields used
                // by Eliminar, ListKey and Guardar for the methods to address the same row.
                clsSql.Where(new TField("Empresa"), OperadoresFiltros.Igual, new TValue(Cols.Empresa));
                clsSql.Where(new TField("Empleado"), OperadoresFiltros.Igual, new TValue(Cols.Empleado));
                clsSql.Where(new TField("TipoPlanilla"), OperadoresFiltros.Igual, new TValue(Cols.TipoPlanilla));
                clsSql.Where(new TField("NumNomina"), OperadoresFiltros.Igual, new TValue(Cols.NumNomina));
                clsSql.Where(new TField("TipoCheque"), OperadoresFiltros.Igual, new TValue(Cols.TipoCheque));

                // On failure the builder's MSG_Error is logged with the method name through
                // Save_Msg and also copied to MsgError, so callers can show it after a false
                // return.
                if (!clsSql.Execute())
                {
                    Metodos.Save_Msg(this, clsSql.MSG_Error, "Modificar");
                    base.MsgError = clsSql.MSG_Error;
                    result = false;
                }

                return result;
            }
            catch (Exception ex)
            {
                Metodos.Save_Msg(this, ex.Message, "Modificar");
                base.MsgError = ex.Message;
                return false;
            }
        }

        /// <summary>
        ///     Metodo para eliminar un registro segun la llave primaria
        /// </summary>
        /// <returns>true/false resultado de la operación</returns>
        public bool Eliminar()
        {
            try
            {
                bool result = true;

                // The row to delete is chosen by the key fields currently in Cols, so Cols must
                // already hold the key, for example after ListKey or by setting the five fields.
                TDelete clsSql = new TDelete(base._Transaccion.Conexion);
                clsSql.Table = "Pl_ChequesGen";

                clsSql.Where(new TField("Empresa"), OperadoresFiltros.Igual, new TValue(Cols.Empresa));
                clsSql.Where(new TField("Empleado"), OperadoresFiltros.Igual, new TValue(Cols.Empleado));
                clsSql.Where(new TField("TipoPlanilla"), OperadoresFiltros.Igual, new TValue(Cols.TipoPlanilla));
                clsSql.Where(new TField("NumNomina"), OperadoresFiltros.Igual, new TValue(Cols.NumNomina));
                clsSql.Where(new TField("TipoCheque"), OperadoresFiltros.Igual, new TValue(Cols.TipoCheque));

                if (!clsSql.Execute())
                {
                    Metodos.Save_Msg(this, clsSql.MSG_Error, "Eliminar");
                    base.MsgError = clsSql.MSG_Error;
                    result = false;
                }

                return result;
            }
            catch (Exception ex)
            {
                Metodos.Save_Msg(this, ex.Message, "Eliminar");
                base.MsgError = ex.Message;
                return false;
            }
        }

        /// <summary>
        ///     Metodo que selecciona registro por la llave principal de la clase
        /// </summary>
        /// <returns>true si lo encontró, false si no</returns>
        public bool ListKey()
        {
            try
            {
                // A left join keeps the cheque row even when no employee matches; the employee
                // only supplies the name columns.
                TJoin clsJoin = new TJoin(TTipoJoin.Left, "Pl_Empleados", "E");
                clsJoin.Where(new TField("E", "Empresa"), OperadoresFiltros.Igual, new TField("A", "Empresa"));
                clsJoin.Where(new TField("E", "Empleado"), OperadoresFiltros.Igual, new TField("A", "Empleado"));

                TQuery clsSql = new TQuery(base._Transaccion.Conexion);
                clsSql.Selected(new TField("A", "Empresa"));
                clsSql.Selected(new TField("A", "Empleado"));
                clsSql.Selected(new TField("A", "TipoPlanilla"));
                clsSql.Selected(new TField("A", "NumNomina"));
                clsSql.Selected(new TField("A", "TipoCheque"));
                clsSql.Selected(new TField("A", "CtaBancaria"));
                clsSql.Selected(new TField("A", "PagarA"));
                clsSql.Selected(new TField("A", "Fecha"));
                clsSql.Selected(new TField("A", "Monto"));
                clsSql.Selected(new TField("A", "Concepto"));
                clsSql.Selected(new TField("A", "FechaCierre"));
                // NomCompleto is built from the trimmed Apellido1 and Apellido2 joined with the "
                // " argument, then joined with the trimmed Nombre the same way. The alias must
                // stay "NomCompleto" because Record_Col reads the column by that name.
                clsSql.Selected(new TConcat(
                    new TConcat(new TTrim(new TField("E", "Apellido1")), new TTrim(new TField("E", "Apellido2")), " "),
                    new TTrim(new TField("E", "Nombre")),
                    "NomCompleto", " "));

                clsSql.From(new TFrom("Pl_ChequesGen", "A", true));
                clsSql.From(clsJoin);
                clsSql.Where(new TField("A", "Empresa"), OperadoresFiltros.Igual, new TValue(Cols.Empresa));
                clsSql.Where(new TField("A", "Empleado"), OperadoresFiltros.Igual, new TValue(Cols.Empleado));
                clsSql.Where(new TField("A", "TipoPlanilla"), OperadoresFiltros.Igual, new TValue(Cols.TipoPlanilla));
                clsSql.Where(new TField("A", "NumNomina"), OperadoresFiltros.Igual, new TValue(Cols.NumNomina));
                clsSql.Where(new TField("A", "TipoCheque"), OperadoresFiltros.Igual, new TValue(Cols.TipoCheque));

                // Open returning false means the query itself failed; a successful open with zero
                // rows means the key was not found, and the two cases are reported separately
                // below.
                if (clsSql.Open())
                {
                    if (clsSql.RowCount > 0)
                    {
                        // Record_Load reads _Data.Tables[0].Rows[0], so the result table has to be
                        // the first table in _Data once Clear has run and it is added.
                        base._Eof = false;
                        Clear();
                        base._Data.Tables.Add(clsSql.Data);
                        Record_Load();
                        return true;
                    }

                    // The not-found case writes a fixed text to the log and the query's MSG_Error
                    // to MsgError.
                    Metodos.Save_Msg(this, "No se encontró el registro", "ListKey");
                    base.MsgError = clsSql.MSG_Error;
                    return false;
                }

                Metodos.Save_Msg(this, clsSql.MSG_Error, "ListKey");
                base.MsgError = clsSql.MSG_Error;
                return false;
            }
            catch (Exception ex)
            {
                Metodos.Save_Msg(this, ex.Message, "ListKey");
                base.MsgError = ex.Message;
                return false;
            }
        }

        /// <summary>
        ///     Metodo que inserta un registro en la clase
        /// </summary>
        /// <returns>true/false resultado de la operación</returns>
        public bool Guardar()
        {
            try
            {
                bool result = true;

                // All eleven columns are written, including the five key fields. FechaCierre is
                // nullable, so a cheque can be inserted without a closing date.
                TInsert clsSql = new TInsert(base._Transaccion.Conexion);
                clsSql.Table = "Pl_ChequesGen";

                clsSql.Into("Empresa", new TValue(Cols.Empresa));
                clsSql.Into("Empleado", new TValue(Cols.Empleado));
                clsSql.Into("TipoPlanilla", new TValue(Cols.TipoPlanilla));
                clsSql.Into("NumNomina", new TValue(Cols.NumNomina));
                clsSql.Into("TipoCheque", new TValue(Cols.TipoCheque));
                clsSql.Into("CtaBancaria", new TValue(Cols.CtaBancaria));
                clsSql.Into("PagarA", new TValue(Cols.PagarA));
                clsSql.Into("Fecha", new TValue(Cols.Fecha));
                clsSql.Into("Monto", new TValue(Cols.Monto));
                clsSql.Into("Concepto", new TValue(Cols.Concepto));
                clsSql.Into("FechaCierre", new TValue(Cols.FechaCierre));

                if (!clsSql.Execute())
                {
                    Metodos.Save_Msg(this, clsSql.MSG_Error, "Guardar");
                    base.MsgError = clsSql.MSG_Error;
                    result = false;
                }

                return result;
            }
            catch (Exception ex)
            {
                Metodos.Save_Msg(this, ex.Message, "Guardar");
                base.MsgError = ex.Message;
                return false;
            }
        }

        /// <summary>
        ///     Metodo que retorna un filtro segun el valor y el campo de busqueda
        /// </summary>
        /// <param name="pParam">Parametros para filtrar la consulta</param>
        /// <returns>true/false resultado de la operación</returns>
        public bool Listar(ParamFilter pParam)
        {
            try
            {
                TJoin clsJoin = new TJoin(TTipoJoin.Left, "Pl_Empleados", "E");
                clsJoin.Where(new TField("E", "Empresa"), OperadoresFiltros.Igual, new TField("A", "Empresa"));
                clsJoin.Where(new TField("E", "Empleado"), OperadoresFiltros.Igual, new TField("A", "Empleado"));
                // This condition sits on the left join, not on the query filter, so a cheque whose
                // employee has Estado "I" is still listed; only the employee's name columns fail
                // to match.
                clsJoin.Where(new TField("E", "Estado"), OperadoresFiltros.Diferente, new TValue("I"));

                TQuery clsSql = new TQuery(base._Transaccion.Conexion);
                clsSql.Selected(new TField("A", "Empresa"));
                clsSql.Selected(new TField("A", "Empleado"));
                clsSql.Selected(new TField("A", "TipoPlanilla"));
                clsSql.Selected(new TField("A", "NumNomina"));
                clsSql.Selected(new TField("A", "TipoCheque"));
                clsSql.Selected(new TField("A", "CtaBancaria"));
                clsSql.Selected(new TField("A", "PagarA"));
                clsSql.Selected(new TField("A", "Fecha"));
                clsSql.Selected(new TField("A", "Monto"));
                clsSql.Selected(new TField("A", "Concepto"));
                clsSql.Selected(new TField("A", "FechaCierre"));
                clsSql.Selected(new TConcat(
                    new TConcat(new TTrim(new TField("E", "Apellido1")), new TTrim(new TField("E", "Apellido2")), " "),
                    new TTrim(new TField("E", "Nombre")),
                    "NomCompleto", " "));

                clsSql.From(new TFrom("Pl_ChequesGen", "A", true));
                clsSql.From(clsJoin);
                // Each filter is added only when its parameter is above zero, so 0 means "any
                // value". For example, Empresa=1 with every other field 0 lists every open cheque
                // of company 1. TipoDoc is the parameter that filters TipoCheque.
                if (pParam.Empresa > 0) clsSql.Where(new TField("A", "Empresa"), OperadoresFiltros.Igual, new TValue(pParam.Empresa));
                if (pParam.Empleado > 0)
                    clsSql.Where(new TField("A", "Empleado"), OperadoresFiltros.Igual, new TValue(pParam.Empleado));
                if (pParam.TipoPlanilla > 0)
                    clsSql.Where(new TField("A", "TipoPlanilla"), OperadoresFiltros.Igual,
                        new TValue(pParam.TipoPlanilla));
                if (pParam.NumNomina > 0)
                    clsSql.Where(new TField("A", "NumNomina"), OperadoresFiltros.Igual, new TValue(pParam.NumNomina));
                if (pParam.TipoDoc > 0)
                    clsSql.Where(new TField("A", "TipoCheque"), OperadoresFiltros.Igual, new TValue(pParam.TipoDoc));
                // These two conditions are always applied: only cheques with a positive Monto and
                // no FechaCierre are listed, whatever the parameters say.
                clsSql.Where(new TField("A", "Monto"), OperadoresFiltros.Mayor, new TValue(0));
                clsSql.Where(new TField("A", "FechaCierre"), OperadoresFiltros.Es_Nulo, null);

                // Rows come sorted by payee and then by date, and ColsList keeps that order.
                clsSql.OrdenBy(new TField("A", "PagarA"));
                clsSql.OrdenBy(new TField("A", "Fecha"));

                if (clsSql.Open())
                {
                    if (clsSql.RowCount > 0)
                    {
                        base._Eof = false;
                        Clear();
                        base._Data.Tables.Add(clsSql.Data);
                        // Record_Load_List appends to ColsList and does not empty it itself.
                        Record_Load_List();
                        return true;
                    }

                    // Unlike the other failure paths, an empty result is not sent to Save_Msg; it
                    // only sets MsgError.
                    base.MsgError = "No hay datos por mostrar";
                    return false;
                }

                Metodos.Save_Msg(this, clsSql.MSG_Error, "Listar");
                base.MsgError = clsSql.MSG_Error;
                return false;
            }
            catch (Exception ex)
            {
                Metodos.Save_Msg(this, ex.Message, "Listar");
                base.MsgError = ex.Message;
                return false;
            }
        }

        /// <summary>
        ///     Metodo que genera los cheques segun la planilla
        /// </summary>
        /// <returns>true/false resultado de la operación</returns>
        public bool GenerarChequesPlanilla()
        {
            try
            {
                TStoreProcedure clsSql = new TStoreProcedure(base._Transaccion.Conexion);
                // The stored procedure is run without expecting a result set, so success is judged
                // only by Execute's return value.
                clsSql.ResultData = false;
                clsSql.SpName = "PL_GenCheques";

                // Parameters are positional, so this order must match the parameter list of
                // PL_GenCheques. The final argument is the local time at the moment of the call.
                clsSql.Param(new TValue(Cols.Empresa));
                clsSql.Param(new TValue(Cols.TipoPlanilla));
                clsSql.Param(new TValue(Cols.NumNomina));
                clsSql.Param(new TValue(Cols.TipoCheque));
                clsSql.Param(new TValue(Cols.CtaBancaria));
                clsSql.Param(new TValue(Cols.CtaContable));
                clsSql.Param(new TValue(Cols.Centro_Costo));
                clsSql.Param(new TValue(Cols.Centro_Costo2));
                clsSql.Param(new TValue(Cols.Centro_Costo3));
                clsSql.Param(new TValue(Cols.Centro_Costo4));
                clsSql.Param(new TValue(Cols.Centro_Costo5));
                clsSql.Param(new TValue(DateTime.Now));

                // Success clears MsgError. This method never calls Save_Msg, so its failures reach
                // the caller only through MsgError.
                if (clsSql.Execute())
                {
                    base.MsgError = "";
                    return true;
                }

                base.MsgError = clsSql.MSG_Error;
                return false;
            }
            catch (Exception ex)
            {
                base.MsgError = ex.Message;
                return false;
            }
        }

        /// <summary>
        ///     Metodo que setea los valores en el registro de detalle
        /// </summary>
        private void Record_Load_List()
        {
            // Each row gets its own object from Record_Col. Record_Col also reassigns Cols, so
            // after Listar the Cols property points at the last row's record.
            foreach (DataRow row in base._Data.Tables[0].Rows)
            {
                // This new instance is replaced on the next line by the object Record_Col returns.
                TRegPLChequesGen interfaz = new TRegPLChequesGen();

                interfaz = Record_Col(row);
                ColsList.Add(interfaz);
            }
        }

        /// <summary>
        ///     Metodo que setea los valores en el registro a la tabla segun su registro
        /// </summary>
        private void Record_Load()
        {
            // Cols ends up as the object built by Record_Col; the instance created here is
            // discarded at once.
            Cols = new TRegPLChequesGen();
            Cols = Record_Col(base._Data.Tables[0].Rows[0]);
        }

        /// <summary>
        ///     Metodo que retorna un registro segun una intrucción DataRow
        /// </summary>
        /// <param name="pItem">Registro DataRow a setear</param>
        private TRegPLChequesGen Record_Col(DataRow pItem)
        {
            // Creating a new record here and assigning it to Cols is what makes every call replace
            // the class's current record as a side effect, besides returning it.
            Cols = new TRegPLChequesGen();

            // Column names come from nameof, so the query aliases must match the property names
            // exactly. Field<T> with a non-nullable T throws when the column holds DBNull; only
            // FechaCierre is read as nullable.
            Cols.Empresa = pItem.Field<int>(nameof(Cols.Empresa));
            Cols.Empleado = pItem.Field<int>(nameof(Cols.Empleado));
            Cols.TipoPlanilla = pItem.Field<int>(nameof(Cols.TipoPlanilla));
            Cols.NumNomina = pItem.Field<int>(nameof(Cols.NumNomina));
            Cols.TipoCheque = pItem.Field<int>(nameof(Cols.TipoCheque));
            Cols.CtaBancaria = pItem.Field<int>(nameof(Cols.CtaBancaria));
            Cols.PagarA = pItem.Field<string>(nameof(Cols.PagarA));
            Cols.Fecha = pItem.Field<DateTime>(nameof(Cols.Fecha));
            Cols.Monto = pItem.Field<decimal>(nameof(Cols.Monto));
            Cols.Concepto = pItem.Field<string>(nameof(Cols.Concepto));
            Cols.FechaCierre = pItem.Field<DateTime?>(nameof(Cols.FechaCierre));
            // NomCompleto comes from the join, so this mapping works only on rows from ListKey or
            // Listar, not on a bare Pl_ChequesGen table.
            Cols.NomCompleto = pItem.Field<string>(nameof(Cols.NomCompleto));

            return Cols;
        }

        /// <summary>
        ///     Metodo que retorna el consecutivo de la tabla
        /// </summary>
        /// <returns>Retorna el número del consecutivo - si no es <b>-1</b></returns>
        public int Next_Identity()
        {
            try
            {
                // -1 marks failure to the caller, both when the procedure fails and when an
                // exception is caught.
                int result = -1;

                TStoreProcedure clsSp = new TStoreProcedure(base._Transaccion.Conexion);
                // Unlike PL_GenCheques, this procedure is expected to return data, and the counter
                // is read from it.
                clsSp.ResultData = true;
                clsSp.SpName = "CB_SigContadorWEB";

                clsSp.Param(new TValue(Cols.Empresa));
                clsSp.Param(new TValue("AUXILIARES"));

                if (clsSp.Execute())
                {
                    // The result is renamed and any earlier "Consecutivo" table is removed first,
                    // because DataTableCollection.Add throws on a duplicate table name. This lets
                    // Next_Identity be called repeatedly on the same instance.
                    clsSp.Data.TableName = "Consecutivo";
                    if (base._Data.Tables.Contains("Consecutivo")) base._Data.Tables.Remove("Consecutivo");
                    base._Data.Tables.Add(clsSp.Data);
                    // The counter is the first column of the first row, read as int. An empty
                    // result or a DBNull value throws here and ends in the catch, which returns
                    // -1.
                    result = clsSp.Data.Rows[0].Field<int>(0);
                }
                else
                {
                    // This failure path sets MsgError without logging through Save_Msg. Only an
                    // exception is logged.
                    base.MsgError = clsSp.MSG_Error;
                    result = -1;
                }

                return result;
            }
            catch (Exception ex)
            {
                Metodos.Save_Msg(this, ex.Message, "Next_Identity");
                base.MsgError = ex.Message;
                return -1;
            }
        }
    }
}
