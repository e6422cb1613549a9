/*
 * Reads and writes rows of the PL_Ingresos_Deducciones table for one company through the data
 * access layer's query builders, moving values between database rows and TRegIngresosDeducciones
 * records. Single-row work goes through Cols. Guardar gets a new Id from a stored procedure and
 * inserts. Modificar and Eliminar act on the row keyed by Empresa, Id and Tipo, and ListKey loads
 * that row back into Cols. Listar and IngresosDeduccionesConsulta fill ColsList instead; the
 * latter adds a signed amount joined from PL_SalarioActual. Each bool method returns false on
 * failure and leaves a message in MsgError, and query results pass through the shared _Data data
 * set, whose first table Record_Load and Record_Load_List read.
 */
using WELVAVEX.AccesoDatos;
using WELVAVEX.AccesoTablas;
using WELVAVEX.Mensajes;
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;

namespace WELVAVEX.Planillas
{
    /// <summary>
    /// Inherits the transaction, the _Data data set, _Eof and MsgError from TManagerTable. Callers
    /// fill Cols or a ParamFilter, call a method, and then read Cols, ColsList or MsgError.
    /// </summary>
    public class TIngresosDeducciones : TManagerTable
    {
        /// <summary>
        /// The current single record: input for Guardar, Modificar, Modificar_ExculidoCS and
        /// Eliminar, and output of ListKey. Record_Col also overwrites it, so after a list load it
        /// holds the last row read.
        /// </summary>
        public TRegIngresosDeducciones Cols { get; set; }

        /// <summary>
        /// Records loaded by Listar or IngresosDeduccionesConsulta. Each successful load replaces
        /// it with a new list, so earlier contents are not kept.
        /// </summary>
        public List<TRegIngresosDeducciones> ColsList { get; set; }

        /// <summary>
        /// Starts with an empty record, an empty list and no error message, so callers can set Cols
        /// fields right away.
        /// </summary>
        public TIngresosDeducciones(Acceso_Generico pConexion) : base(pConexion)
        {
            this.Cols = new TRegIngresosDeducciones();
            this.ColsList = new List<TRegIngresosDeducciones>();
            this.MsgError = "";
        }

        /// <summary>
        /// Updates every non-key column of the row whose Empresa, Id and Tipo match Cols, writing
        /// whatever Cols holds, so Cols should be fully filled first (for example by ListKey).
        /// Returns true when Execute succeeds; a failure logs the message under Modificar and
        /// returns false.
        /// </summary>
        public bool Modificar()
        {
            try
            {
                bool result = true;
                TUpdate tUpdate = new TUpdate(this._Transaccion.Conexion);
                tUpdate.Table = "PL_Ingresos_Deducciones";
                tUpdate.SetValue("Nombre", new TValue(this.Cols.Nombre));
                tUpdate.SetValue("Descripcion", new TValue(this.Cols.Descripcion));
                tUpdate.SetValue("Clase", new TValue(this.Cols.Clase));
                tUpdate.SetValue("IndMontoPorc", new TValue(this.Cols.IndMontoPorc));
                tUpdate.SetValue("Valor", new TValue(this.Cols.Valor));
                tUpdate.SetValue("TipoSalario", new TValue(this.Cols.TipoSalario));
                tUpdate.SetValue("CtaContable", new TValue(this.Cols.CtaContable));
                tUpdate.SetValue("AplicaLibroSal", new TValue(this.Cols.AplicaLibroSal));
                tUpdate.SetValue("AplicaRenta", new TValue(this.Cols.AplicaRenta));
                tUpdate.SetValue("AplicaAsociacion", new TValue(this.Cols.AplicaAsociacion));
                tUpdate.SetValue("Prioridad", new TValue(this.Cols.Prioridad));
                tUpdate.SetValue("Centro_Costo", new TValue(this.Cols.Centro_Costo));
                tUpdate.SetValue("Excluido_CS", new TValue(this.Cols.Excluido_CS));
                tUpdate.SetValue("MontoMaximoDeduccion", new TValue(this.Cols.MontoMaximoDeduccion));
                tUpdate.SetValue("TipoClasificacion", new TValue(this.Cols.TipoClasificacion));
                tUpdate.SetValue("Anualidad", new TValue(this.Cols.Anualidad));
                tUpdate.SetValue("Anos_Tope", new TValue(this.Cols.Anos_Tope));
                tUpdate.SetValue("Usuario_Modifica", new TValue(this.Cols.Usuario_Modifica));
                // The timestamp comes from TGetDate, not from Cols, so
                // Cols.Usuario_Fecha_Actualiza is never written by this update.
                tUpdate.SetValue("Usuario_Fecha_Actualiza", new TGetDate());
                tUpdate.SetValue("Anos_Minimos", new TValue(this.Cols.Anos_Minimos));
                tUpdate.SetValue("Centro_Costo2", new TValue(this.Cols.Centro_Costo2));
                tUpdate.SetValue("Centro_Costo3", new TValue(this.Cols.Centro_Costo3));
                tUpdate.SetValue("Centro_Costo4", new TValue(this.Cols.Centro_Costo4));
                tUpdate.SetValue("Centro_Costo5", new TValue(this.Cols.Centro_Costo5));
                // The three conditions together form the key; because Tipo is part of it, the same
                // Id under a different Tipo is a different row and is left unchanged.
                tUpdate.Where(new TField("Empresa"), OperadoresFiltros.Igual, new TValue(this.Cols.Empresa));
                tUpdate.Where(new TField("Id"), OperadoresFiltros.Igual, new TValue(this.Cols.Id));
                tUpdate.Where(new TField("Tipo"), OperadoresFiltros.Igual, new TValue(this.Cols.Tipo));
                // Execute reports failure by returning false rather than throwing; the text of
                // that failure is read from MSG_Error.
                if (!tUpdate.Execute())
                {
                    // The error is logged before MsgError is set, and the method still returns
                    // normally with false.
                    Metodos.Save_Msg(this, tUpdate.MSG_Error, "Modificar");
                    this.MsgError = tUpdate.MSG_Error;
                    result = false;
                }
                return result;
            }
            catch (Exception ex)
            {
                // Exceptions from building or running the statement are caught here too, so
                // callers only ever see true or false.
                Metodos.Save_Msg(this, ex.Message, "Modificar");
                this.MsgError = ex.Message;
                return false;
            }
        }

        /// <summary>
        /// Changes only Excluido_CS and leaves every other column, including
        /// Usuario_Fecha_Actualiza, as stored. Of the record, only Cols.Empresa, Cols.Id and
        /// Cols.Excluido_CS are read.
        /// </summary>
        public bool Modificar_ExculidoCS()
        {
            try
            {
                bool result = true;
                TUpdate tUpdate = new TUpdate(this._Transaccion.Conexion);
                TExpOperation condicion = new TExpOperation(new TField("Saldo"), OperacionExp.Resta, new TValue(0));
                TCase tCase = new TCase(new TField("id"), new TValue(0));
                tCase.AddWhen(new TField("id"), OperadoresFiltros.Igual, new TValue(this.Cols.Id), new TValue(1));
                tUpdate.Table = "PL_Ingresos_Deducciones";
                // The filter is the company and the concept Id, so this sets the Excluido_CS value
                // only on that concept of the company.
                tUpdate.SetValue("Excluido_CS", new TValue(this.Cols.Excluido_CS));
                // Unlike Modificar there is no Tipo condition, so if the same Id exists under more
                // than one Tipo for the company, every one of those rows gets the new value.
                tUpdate.Where(new TField("Empresa"), OperadoresFiltros.Igual, new TValue(this.Cols.Empresa));
                tUpdate.Where(new TField("Id"), OperadoresFiltros.Igual, new TValue(this.Cols.Id));
                if (!tUpdate.Execute())
                {
                    Metodos.Save_Msg(this, tUpdate.MSG_Error, "Modificar_ExculidoCS");
                    this.MsgError = tUpdate.MSG_Error;
                    result = false;
                }
                return result;
            }
            catch (Exception ex)
            {
                Metodos.Save_Msg(this, ex.Message, "Modificar_ExculidoCS");
                this.MsgError = ex.Message;
                return false;
            }
        }

        /// <summary>
        /// Deletes the row keyed by Cols.Empresa, Cols.Id and Cols.Tipo. The rest of Cols is not
        /// read, and Cols is left as it was, so the caller still holds the deleted values.
        /// </summary>
        public bool Eliminar()
        {
            try
            {
                bool result = true;
                TDelete dCommand = new TDelete(base._Transaccion.Conexion);
                dCommand.Table = "PL_Ingresos_Deducciones";
                dCommand.Where(new TField("Empresa"), OperadoresFiltros.Igual, new TValue(this.Cols.Empresa));
                dCommand.Where(new TField("Id"), OperadoresFiltros.Igual, new TValue(this.Cols.Id));
                dCommand.Where(new TField("Tipo"), OperadoresFiltros.Igual, new TValue(this.Cols.Tipo));
                if (!dCommand.Execute())
                {
                    Metodos.Save_Msg(this, dCommand.MSG_Error, "Eliminar");
                    base.MsgError = dCommand.MSG_Error;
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
        /// Loads the single row keyed by Cols.Empresa, Cols.Id and Cols.Tipo into Cols, replacing a
        /// key-only record with all stored columns. Returns false when the query fails or finds no
        /// row. Monto is not selected here, so Record_Col sets Cols.Monto to 0.
        /// </summary>
        public bool ListKey()
        {
            try
            {
                TRegIngresosDeducciones tRegIngresosDeducciones = new TRegIngresosDeducciones();
                TQuery tQuery = new TQuery(base._Transaccion.Conexion);
                tQuery.Selected(new TField("A", "Empresa"));
                tQuery.Selected(new TField("A", "Id"));
                tQuery.Selected(new TField("A", "Tipo"));
                tQuery.Selected(new TField("A", "Nombre"));
                tQuery.Selected(new TField("A", "Descripcion"));
                tQuery.Selected(new TField("A", "Clase"));
                tQuery.Selected(new TField("A", "IndMontoPorc"));
                tQuery.Selected(new TField("A", "Valor"));
                tQuery.Selected(new TField("A", "TipoSalario"));
                tQuery.Selected(new TField("A", "CtaContable"));
                tQuery.Selected(new TField("A", "AplicaLibroSal"));
                tQuery.Selected(new TField("A", "AplicaRenta"));
                tQuery.Selected(new TField("A", "AplicaAsociacion"));
                tQuery.Selected(new TField("A", "Prioridad"));
                tQuery.Selected(new TField("A", "Centro_Costo"));
                tQuery.Selected(new TField("A", "Excluido_CS"));
                tQuery.Selected(new TField("A", "MontoMaximoDeduccion"));
                tQuery.Selected(new TField("A", "TipoClasificacion"));
                tQuery.Selected(new TField("A", "Anualidad"));
                tQuery.Selected(new TField("A", "Anos_Tope"));
                tQuery.Selected(new TField("A", "Usuario_Modifica"));
                tQuery.Selected(new TField("A", "Usuario_Fecha_Actualiza"));
                tQuery.Selected(new TField("A", "Anos_Minimos"));
                tQuery.Selected(new TField("A", "Centro_Costo2"));
                tQuery.Selected(new TField("A", "Centro_Costo3"));
                tQuery.Selected(new TField("A", "Centro_Costo4"));
                tQuery.Selected(new TField("A", "Centro_Costo5"));
                tQuery.From(new TFrom("PL_Ingresos_Deducciones", "A", pWith_Hint: true));
                tQuery.Where(new TField("A", "Empresa"), OperadoresFiltros.Igual, new TValue(this.Cols.Empresa));
                tQuery.Where(new TField("A", "Id"), OperadoresFiltros.Igual, new TValue(this.Cols.Id));
                tQuery.Where(new TField("A", "Tipo"), OperadoresFiltros.Igual, new TValue(this.Cols.Tipo));
                // Open reports only whether the query ran; an empty result is a separate case
                // handled inside.
                if (tQuery.Open())
                {
                    if (tQuery.RowCount > 0)
                    {
                        // Record_Load reads Tables[0] of _Data, so this order (Clear, then add the
                        // result) must keep the query result as the first table.
                        base._Eof = false;
                        Clear();
                        base._Data.Tables.Add(tQuery.Data);
                        Record_Load();
                        return true;
                    }
                    Metodos.Save_Msg(this, "No se encontró el registro", "ListKey");
                    base.MsgError = tQuery.MSG_Error;
                    return false;
                }
                Metodos.Save_Msg(this, tQuery.MSG_Error, "ListKey");
                base.MsgError = tQuery.MSG_Error;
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
        /// Inserts Cols as a new row. The Id comes from Next_Identity and replaces any Id the
        /// caller set, and the timestamp comes from TGetDate. If no Id can be obtained, the method
        /// returns false before any insert, with MsgError already set by Next_Identity.
        /// </summary>
        public bool Guardar()
        {
            try
            {
                bool result = true;
                TInsert tInsert = new TInsert(base._Transaccion.Conexion);
                // Cols.Id is changed before the insert runs, so even when Execute fails, Cols
                // keeps the new Id rather than the caller's value.
                this.Cols.Id = Next_Identity();
                // -1 is Next_Identity's failure value; this return does no logging of its own.
                if (this.Cols.Id == -1) return false;
                tInsert.Table = "PL_Ingresos_Deducciones";
                tInsert.Into("Empresa", new TValue(this.Cols.Empresa));
                tInsert.Into("Id", new TValue(this.Cols.Id));
                tInsert.Into("Tipo", new TValue(this.Cols.Tipo));
                tInsert.Into("Nombre", new TValue(this.Cols.Nombre));
                tInsert.Into("Descripcion", new TValue(this.Cols.Descripcion));
                tInsert.Into("Clase", new TValue(this.Cols.Clase));
                tInsert.Into("IndMontoPorc", new TValue(this.Cols.IndMontoPorc));
                tInsert.Into("Valor", new TValue(this.Cols.Valor));
                tInsert.Into("TipoSalario", new TValue(this.Cols.TipoSalario));
                tInsert.Into("CtaContable", new TValue(this.Cols.CtaContable));
                tInsert.Into("AplicaLibroSal", new TValue(this.Cols.AplicaLibroSal));
                tInsert.Into("AplicaRenta", new TValue(this.Cols.AplicaRenta));
                tInsert.Into("AplicaAsociacion", new TValue(this.Cols.AplicaAsociacion));
                tInsert.Into("Prioridad", new TValue(this.Cols.Prioridad));
                tInsert.Into("Centro_Costo", new TValue(this.Cols.Centro_Costo));
                tInsert.Into("Excluido_CS", new TValue(this.Cols.Excluido_CS));
                tInsert.Into("MontoMaximoDeduccion", new TValue(this.Cols.MontoMaximoDeduccion));
                tInsert.Into("TipoClasificacion", new TValue(this.Cols.TipoClasificacion));
                tInsert.Into("Anualidad", new TValue(this.Cols.Anualidad));
                tInsert.Into("Anos_Tope", new TValue(this.Cols.Anos_Tope));
                tInsert.Into("Usuario_Modifica", new TValue(this.Cols.Usuario_Modifica));
                tInsert.Into("Usuario_Fecha_Actualiza", new TGetDate());
                tInsert.Into("Anos_Minimos", new TValue(this.Cols.Anos_Minimos));
                tInsert.Into("Centro_Costo2", new TValue(this.Cols.Centro_Costo2));
                tInsert.Into("Centro_Costo3", new TValue(this.Cols.Centro_Costo3));
                tInsert.Into("Centro_Costo4", new TValue(this.Cols.Centro_Costo4));
                tInsert.Into("Centro_Costo5", new TValue(this.Cols.Centro_Costo5));
                if (!tInsert.Execute())
                {
                    Metodos.Save_Msg(this, tInsert.MSG_Error, "Guardar");
                    this.MsgError = tInsert.MSG_Error;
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
        /// Loads every row matching the set filters of pParam into ColsList. A filter applies only
        /// when its value is set: Empresa and Id above 0, Tipo and ClaseStr neither null nor empty.
        /// For example, Empresa 3 with Id 0 and empty strings returns every concept of company 3;
        /// with no filter set, the whole table is returned.
        /// </summary>
        public bool Listar(ParamFilter pParam)
        {
            try
            {
                TQuery tQuery = new TQuery(base._Transaccion.Conexion);
                tQuery.Selected(new TField("A", "Empresa"));
                tQuery.Selected(new TField("A", "Id"));
                tQuery.Selected(new TField("A", "Tipo"));
                tQuery.Selected(new TField("A", "Nombre"));
                tQuery.Selected(new TField("A", "Descripcion"));
                tQuery.Selected(new TField("A", "Clase"));
                tQuery.Selected(new TField("A", "IndMontoPorc"));
                tQuery.Selected(new TField("A", "Valor"));
                tQuery.Selected(new TField("A", "TipoSalario"));
                tQuery.Selected(new TField("A", "CtaContable"));
                tQuery.Selected(new TField("A", "AplicaLibroSal"));
                tQuery.Selected(new TField("A", "AplicaRenta"));
                tQuery.Selected(new TField("A", "AplicaAsociacion"));
                tQuery.Selected(new TField("A", "Prioridad"));
                tQuery.Selected(new TField("A", "Centro_Costo"));
                tQuery.Selected(new TField("A", "Excluido_CS"));
                tQuery.Selected(new TField("A", "MontoMaximoDeduccion"));
                tQuery.Selected(new TField("A", "TipoClasificacion"));
                tQuery.Selected(new TField("A", "Anualidad"));
                tQuery.Selected(new TField("A", "Anos_Tope"));
                tQuery.Selected(new TField("A", "Usuario_Modifica"));
                tQuery.Selected(new TField("A", "Usuario_Fecha_Actualiza"));
                tQuery.Selected(new TField("A", "Anos_Minimos"));
                tQuery.Selected(new TField("A", "Centro_Costo2"));
                tQuery.Selected(new TField("A", "Centro_Costo3"));
                tQuery.Selected(new TField("A", "Centro_Costo4"));
                tQuery.Selected(new TField("A", "Centro_Costo5"));
                tQuery.From(new TFrom("PL_Ingresos_Deducciones", "A", pWith_Hint: true));
                if (pParam.Empresa > 0) tQuery.Where(new TField("A", "Empresa"), OperadoresFiltros.Igual, new TValue(pParam.Empresa));
                if (pParam.Id > 0) tQuery.Where(new TField("A", "Id"), OperadoresFiltros.Igual, new TValue(pParam.Id));
                if (pParam.Tipo != null && pParam.Tipo != "") tQuery.Where(new TField("A", "Tipo"), OperadoresFiltros.Igual, new TValue(pParam.Tipo));
                // ClaseStr is compared with the Clase column by equality; null and an empty string
                // both mean no filter.
                if (pParam.ClaseStr != null && pParam.ClaseStr != "") tQuery.Where(new TField("A", "Clase"), OperadoresFiltros.Igual, new TValue(pParam.ClaseStr));
                if (tQuery.Open())
                {
                    // Only a non-empty result replaces ColsList. On zero rows, ColsList keeps
                    // whatever it held before.
                    if (tQuery.RowCount > 0)
                    {
                        base._Eof = false;
                        Clear();
                        base._Data.Tables.Add(tQuery.Data);
                        Record_Load_List();
                        return true;
                    }
                    // An empty result is not logged through Save_Msg, only reported in MsgError.
                    base.MsgError = "No hay datos por mostrar";
                    return false;
                }
                Metodos.Save_Msg(this, tQuery.MSG_Error, "Listar");
                base.MsgError = tQuery.MSG_Error;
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
        /// Lists concepts joined with their PL_SalarioActual rows and adds a signed Monto column,
        /// filling ColsList. Filters follow Listar's rule (set when above 0 or non-empty), and
        /// TipoPlanilla and Empleado apply to the joined table. Errors here are logged under the
        /// name Listar.
        /// </summary>
        public bool IngresosDeduccionesConsulta(ParamFilter pParam)
        {
            try
            {
                TQuery tQuery = new TQuery(base._Transaccion.Conexion);
                // Left join matched on company, on the concept Id against IngresoDeduccion, and on
                // Tipo. Each concept is kept even without a salary row, and a concept with several
                // salary rows appears once per row.
                TJoin joinSql = new TJoin(TTipoJoin.Left, "PL_SalarioActual", "B");
                joinSql.Where(new TField("B", "Empresa"), OperadoresFiltros.Igual, new TField("A", "Empresa"));
                joinSql.Where(new TField("B", "IngresoDeduccion"), OperadoresFiltros.Igual, new TField("A", "Id"));
                joinSql.Where(new TField("B", "Tipo"), OperadoresFiltros.Igual, new TField("A", "Tipo"));

                TCase nMonto = new TCase(new TField("A", "Tipo"),"Monto");
                nMonto.AddWhen(new TValue("I"), new TField("B", "Monto"));
                nMonto.AddWhen(new TValue("D"), new TField("B", "Monto * -1"));

                tQuery.Selected(new TField("A", "Empresa"));
                tQuery.Selected(new TField("A", "Id"));
                tQuery.Selected(new TField("A", "Tipo"));
                tQuery.Selected(new TField("A", "Nombre"));
                tQuery.Selected(new TField("A", "Descripcion"));
                tQuery.Selected(new TField("A", "Clase"));
                tQuery.Selected(new TField("A", "IndMontoPorc"));
                tQuery.Selected(new TField("A", "Valor"));
                tQuery.Selected(new TField("A", "TipoSalario"));
                tQuery.Selected(new TField("A", "CtaContable"));
                tQuery.Selected(new TField("A", "AplicaLibroSal"));
                tQuery.Selected(new TField("A", "AplicaRenta"));
                tQuery.Selected(new TField("A", "AplicaAsociacion"));
                tQuery.Selected(new TField("A", "Prioridad"));
                tQuery.Selected(new TField("A", "Centro_Costo"));
                tQuery.Selected(new TField("A", "Excluido_CS"));
                tQuery.Selected(new TField("A", "MontoMaximoDeduccion"));
                tQuery.Selected(new TField("A", "TipoClasificacion"));
                tQuery.Selected(new TField("A", "Anualidad"));
                tQuery.Selected(new TField("A", "Anos_Tope"));
                tQuery.Selected(new TField("A", "Usuario_Modifica"));
                tQuery.Selected(new TField("A", "Usuario_Fecha_Actualiza"));
                tQuery.Selected(new TField("A", "Anos_Minimos"));
                tQuery.Selected(new TField("A", "Centro_Costo2"));
                tQuery.Selected(new TField("A", "Centro_Costo3"));
                tQuery.Selected(new TField("A", "Centro_Costo4"));
                tQuery.Selected(new TField("A", "Centro_Costo5"));
                tQuery.Selected(nMonto);

                tQuery.From(new TFrom("PL_Ingresos_Deducciones", "A", pWith_Hint: true));
                tQuery.From(joinSql);
                if (pParam.Empresa > 0) tQuery.Where(new TField("A", "Empresa"), OperadoresFiltros.Igual, new TValue(pParam.Empresa));
                // These filters test B columns in the WHERE clause. When TipoPlanilla or Empleado
                // is set, concepts with no matching salary row (whose B columns are null) drop
                // out, as in an inner join.
                if (pParam.TipoPlanilla > 0) tQuery.Where(new TField("B", "TipoPlanilla"), OperadoresFiltros.Igual, new TValue(pParam.TipoPlanilla));
                if (pParam.Empleado > 0) tQuery.Where(new TField("B", "Empleado"), OperadoresFiltros.Igual, new TValue(pParam.Empleado));
                if (pParam.Tipo != null && pParam.Tipo != "") tQuery.Where(new TField("A", "Tipo"), OperadoresFiltros.Igual, new TValue(pParam.Tipo));
                tQuery.OrdenBy("A", "Tipo", TipoOrden.Descendente);
                if (tQuery.Open())
                {
                    if (tQuery.RowCount > 0)
                    {
                        base._Eof = false;
                        Clear();
                        base._Data.Tables.Add(tQuery.Data);
                        Record_Load_List();
                        return true;
                    }
                    base.MsgError = "No hay datos por mostrar";
                    return false;
                }
                Metodos.Save_Msg(this, tQuery.MSG_Error, "Listar");
                base.MsgError = tQuery.MSG_Error;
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
        /// Fills ColsList with one record for each row of the first table in _Data.
        /// </summary>
        private void Record_Load_List()
        {
            // Each row goes through Record_Col, which also sets Cols, so after the loop Cols
            // equals the last record in the list.
            this.ColsList = new List<TRegIngresosDeducciones>();
            foreach (DataRow item in base._Data.Tables[0].Rows)
            {
                TRegIngresosDeducciones dCols = new TRegIngresosDeducciones();
                dCols = Record_Col(item);
                this.ColsList.Add(dCols);
            }
        }

        /// <summary>
        /// Reads only the first row of the first table in _Data. Callers reach this only after
        /// checking RowCount &gt; 0, since an empty table would throw on Rows[0].
        /// </summary>
        private void Record_Load()
        {
            this.Cols = new TRegIngresosDeducciones();
            this.Cols = Record_Col(base._Data.Tables[0].Rows[0]);
        }

        /// <summary>
        /// Maps one DataRow to a new record by column name, assigning it to Cols as well as
        /// returning it. Field&lt;T&gt; with a non-nullable type throws InvalidCastException on
        /// DBNull, and a column missing from the table throws ArgumentException; either way the
        /// calling method's catch returns false with the message in MsgError.
        /// </summary>
        private TRegIngresosDeducciones Record_Col(DataRow pItem)
        {
            Cols = new TRegIngresosDeducciones();
            Cols.Empresa = pItem.Field<Int32>("Empresa");
            Cols.Id = pItem.Field<Int32>("Id");
            Cols.Tipo = pItem.Field<string>("Tipo");
            Cols.Nombre = pItem.Field<string>("Nombre");
            Cols.Descripcion = pItem.Field<string>("Descripcion");
            Cols.Clase = pItem.Field<string>("Clase");
            Cols.IndMontoPorc = pItem.Field<Boolean>("IndMontoPorc");
            Cols.Valor = pItem.Field<Decimal>("Valor");
            Cols.TipoSalario = pItem.Field<string>("TipoSalario");
            Cols.CtaContable = pItem.Field<Int32>("CtaContable");
            Cols.AplicaLibroSal = pItem.Field<Boolean>("AplicaLibroSal");
            Cols.AplicaRenta = pItem.Field<Boolean>("AplicaRenta");
            Cols.AplicaAsociacion = pItem.Field<Boolean>("AplicaAsociacion");
            Cols.Prioridad = pItem.Field<Int32>("Prioridad");
            Cols.Centro_Costo = pItem.Field<Int32>("Centro_Costo");
            Cols.Excluido_CS = pItem.Field<Boolean>("Excluido_CS");
            Cols.MontoMaximoDeduccion = pItem.Field<Decimal>("MontoMaximoDeduccion");
            Cols.TipoClasificacion = pItem.Field<string>("TipoClasificacion");
            Cols.Anualidad = pItem.Field<Boolean>("Anualidad");
            Cols.Anos_Tope = pItem.Field<Int32>("Anos_Tope");
            Cols.Usuario_Modifica = pItem.Field<string>("Usuario_Modifica");
            Cols.Usuario_Fecha_Actualiza = pItem.Field<DateTime>("Usuario_Fecha_Actualiza");
            Cols.Anos_Minimos = pItem.Field<Int32>("Anos_Minimos");
            // Monto exists only in IngresosDeduccionesConsulta results and is null for a concept
            // with no joined salary row. That case and a missing column both give 0.
            Cols.Monto = pItem.Table.Columns.Contains("Monto") == true ? (pItem.Field<Decimal?>("Monto") ?? 0) : 0;
            // Centro_Costo2 to Centro_Costo5 default to 0 when the result table lacks them. When
            // present, they must not be null, because they are read as non-nullable Int32.
            Cols.Centro_Costo2 = pItem.Table.Columns.Contains("Centro_Costo2") == true ? pItem.Field<Int32>("Centro_Costo2") : 0;
            Cols.Centro_Costo3 = pItem.Table.Columns.Contains("Centro_Costo3") == true ? pItem.Field<Int32>("Centro_Costo3") : 0;
            Cols.Centro_Costo4 = pItem.Table.Columns.Contains("Centro_Costo4") == true ? pItem.Field<Int32>("Centro_Costo4") : 0;
            Cols.Centro_Costo5 = pItem.Table.Columns.Contains("Centro_Costo5") == true ? pItem.Field<Int32>("Centro_Costo5") : 0;
            return Cols;
        }

        /// <summary>
        /// Calls the PL_ConsecutivoWeb procedure for the next Id, passing Cols.Empresa and the
        /// fixed code IngreDedud, so Cols.Empresa must be set first. The value is the first column
        /// of the first returned row; -1 means failure, with the message in MsgError.
        /// </summary>
        public int Next_Identity()
        {
            try
            {
                int result = -1;
                TStoreProcedure tStoreProcedure = new TStoreProcedure(base._Transaccion.Conexion);
                tStoreProcedure.ResultData = true;
                tStoreProcedure.SpName = "PL_ConsecutivoWeb";
                tStoreProcedure.Param(new TValue(Cols.Empresa), TTipoParamSP.Input);
                tStoreProcedure.Param(new TValue("IngreDedud"), TTipoParamSP.Input);
                if (tStoreProcedure.Execute())
                {
                    // Any earlier Consecutivo table is removed first because a DataSet rejects two
                    // tables with the same name. The new table then stays in _Data after the call.
                    tStoreProcedure.Data.TableName = "Consecutivo";
                    if (base._Data.Tables.Contains("Consecutivo")) base._Data.Tables.Remove("Consecutivo");
                    base._Data.Tables.Add(tStoreProcedure.Data);
                    // An empty result would throw on Rows[0]; the catch below then returns -1, so
                    // Guardar stops without inserting.
                    result = tStoreProcedure.Data.Rows[0].Field<int>(0);
                }
                else
                {
                    // Unlike the exception path, a failed Execute is not logged through Save_Msg;
                    // only MsgError carries the message.
                    this.MsgError = tStoreProcedure.MSG_Error;
                    result = -1;
                }
                return result;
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
