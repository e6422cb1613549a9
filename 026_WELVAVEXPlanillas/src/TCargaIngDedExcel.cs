/*
 * Stores and reads spreadsheet loads of income and deduction concepts. Each load is a header row
 * in PL_CargaIngDed_Excel, keyed by Empresa and ID, with its employee lines in
 * PL_CargaIngDed_Excel_detalle, and all SQL is built with the query, insert, update, delete and
 * stored-procedure helpers on the inherited transaction's connection. Cols is the shared working
 * record: callers fill it before writes and key lookups, single-row reads replace it, and list
 * reads append to ColsList. Guardar must run header before detail, because the header insert draws
 * the new ID from PL_ConsecutivoWeb and the detail rows reuse it; Eliminar runs in the reverse
 * order. Each public method except the constructor catches exceptions, leaves the text in MsgError
 * and returns false (or -1) instead of throwing.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using WELVAVEX.AccesoTablas;
using WELVAVEX.Mensajes;

namespace WELVAVEX.Planillas
{
    /*Clase  para    el manejo de clase TCargaIngDedExcel*/
    public class TCargaIngDedExcel : TManagerTable
    {

        /// <summary>
        /// Current header record: input for the Empresa/ID keys and column values of writes and
        /// filters, and output of ListKey; list reads also overwrite it row by row, leaving the
        /// last loaded row here.
        /// </summary>
        public TRegCargaIngDedExcel Cols { get; set; }

        /// <summary>
        /// Rows collected by the list queries (Listar, both ListaArchivos overloads,
        /// ExistenEmpleadosIngDeduccion); each call appends to it and nothing in this class empties
        /// it.
        /// </summary>
        public List<TRegCargaIngDedExcel> ColsList { get; set; }

        //Constructor
        public TCargaIngDedExcel(Acceso_Generico pConexion) : base(pConexion)
        {

            // Both members start non-null so callers can set keys on Cols and iterate ColsList
            // before any query has run.
            Cols = new TRegCargaIngDedExcel();
            ColsList = new List<TRegCargaIngDedExcel>();

            // An empty MsgError means no error has been recorded yet; each failing path below
            // overwrites it.
            this.MsgError = "";

        }



        //Public Funtions

        public bool Modificar()
        {
            // Rewrites every non-key header column from Cols for the single row matching
            // Cols.Empresa and Cols.ID; if no row matches, the update still reports whatever
            // Execute returns.
            try
            {

                bool Result = true;

                TUpdate _Update = new TUpdate(_Transaccion.Conexion);

                _Update.Table = "PL_CargaIngDed_Excel";

                _Update.SetValue("Usuario_Crea", new TValue(Cols.Usuario_Crea));
                // Fecha_crea is written back from Cols, so a record changed without first loading
                // it through ListKey would overwrite the creation date with the default DateTime
                // held in Cols.
                _Update.SetValue("Fecha_crea", new TValue(Cols.Fecha_crea));
                _Update.SetValue("IngDed", new TValue(Cols.IngDed));
                _Update.SetValue("Tipo", new TValue(Cols.Tipo));
                _Update.SetValue("Estado", new TValue(Cols.Estado));
                _Update.SetValue("Usuario_aplica", new TValue(Cols.Usuario_aplica));
                _Update.SetValue("Fecha_Aplica", new TValue(Cols.Fecha_Aplica));
                // Both key conditions are required; with only Empresa, every load of the company
                // would be overwritten.
                _Update.Where(new TField("Empresa"), OperadoresFiltros.Igual, new TValue(Cols.Empresa));
                _Update.Where(new TField("ID"), OperadoresFiltros.Igual, new TValue(Cols.ID));

                if (!_Update.Execute())
                {
                    // The error is logged through Save_Msg and also copied to MsgError so the
                    // caller can show it.
                    Metodos.Save_Msg(this, _Update.MSG_Error, "Modificar");
                    this.MsgError = _Update.MSG_Error;

                    Result = false;
                }

                return Result;

            }
            catch (Exception e)
            {
                Metodos.Save_Msg(this, e.Message, "Modificar");
                this.MsgError = e.Message;

                return false;
            }

        }

        /// <summary>
        /// Elimina Detalle y luego el encabezado
        /// </summary>
        /// <returns></returns>
        public bool Eliminar()
        {
            // Details are deleted before the header so no detail rows are left pointing to a
            // removed header; each step's failure is turned into an exception so it reaches the
            // single catch below.
            try
            {

                if (!EliminarDetalle())
                {
                    // EliminarDetalle already logged and set MsgError; rethrowing it logs the same
                    // text again under "Eliminar".
                    throw new Exception(this.MsgError);
                }

                if (!EliminarEncabezado())
                {
                    // At this point the detail rows are already deleted; they stay deleted unless
                    // the caller rolls back the transaction.
                    throw new Exception(this.MsgError);
                }


                return true;

            }
            catch (Exception e)
            {

                Metodos.Save_Msg(this, e.Message, "Eliminar");
                this.MsgError = e.Message;

                return false;
            }



        }

        public bool EliminarEncabezado()
        {
            // Removes only the header row for Cols.Empresa and Cols.ID; it does not touch details,
            // so calling it alone can leave orphan detail rows.
            try
            {

                bool Result = true;

                TDelete _Delete = new TDelete(_Transaccion.Conexion);


                _Delete.Table = "PL_CargaIngDed_Excel";

                _Delete.Where(new TField("Empresa"), OperadoresFiltros.Igual, new TValue(Cols.Empresa));
                _Delete.Where(new TField("ID"), OperadoresFiltros.Igual, new TValue(Cols.ID));

                if (!_Delete.Execute())
                {
                    Metodos.Save_Msg(this, _Delete.MSG_Error, "Eliminar");
                    this.MsgError = _Delete.MSG_Error;

                    Result = false;
                }

                return Result;

            }
            catch (Exception e)
            {
                Metodos.Save_Msg(this, e.Message, "Eliminar");
                this.MsgError = e.Message;

                return false;
            }

        }

        public bool EliminarDetalle()
        {
            // Removes every detail line of the load identified by Cols.Empresa and Cols.ID; a load
            // with zero lines still counts as success when Execute succeeds.
            try
            {

                bool Result = true;

                TDelete _Delete = new TDelete(_Transaccion.Conexion);


                _Delete.Table = "PL_CargaIngDed_Excel_detalle";

                _Delete.Where(new TField("Empresa"), OperadoresFiltros.Igual, new TValue(Cols.Empresa));
                _Delete.Where(new TField("ID"), OperadoresFiltros.Igual, new TValue(Cols.ID));

                if (!_Delete.Execute())
                {
                    // The log label is "Eliminar" rather than this method's own name, so logs
                    // cannot tell the header step from the detail step.
                    Metodos.Save_Msg(this, _Delete.MSG_Error, "Eliminar");
                    this.MsgError = _Delete.MSG_Error;

                    Result = false;
                }

                return Result;

            }
            catch (Exception e)
            {
                Metodos.Save_Msg(this, e.Message, "Eliminar");
                this.MsgError = e.Message;

                return false;
            }

        }

        public bool ListKey()
        {
            // Reads one header by Empresa and ID into Cols, so Cols.Empresa and Cols.ID must be
            // set before the call.
            try
            {


                TQuery _Query = new TQuery(_Transaccion.Conexion);

                _Query.Selected(new TField("A", "Empresa"));
                _Query.Selected(new TField("A", "ID"));
                _Query.Selected(new TField("A", "Usuario_Crea"));
                _Query.Selected(new TField("A", "Fecha_crea"));
                _Query.Selected(new TField("A", "IngDed"));
                _Query.Selected(new TField("A", "Tipo"));
                _Query.Selected(new TField("A", "Estado"));
                _Query.Selected(new TField("A", "Usuario_aplica"));
                _Query.Selected(new TField("A", "Fecha_Aplica"));
                // IngDedNombre is selected as an empty literal so Record_Col, which reads that
                // column for every query, finds it here too.
                _Query.Selected(new TValue("", "IngDedNombre"));


                // Alias "A" is the prefix every selected and filtered field above and below refers
                // to.
                _Query.From(new TFrom("PL_CargaIngDed_Excel", "A", true));


                _Query.Where(new TField("A", "Empresa"), OperadoresFiltros.Igual, new TValue(Cols.Empresa));
                _Query.Where(new TField("A", "ID"), OperadoresFiltros.Igual, new TValue(Cols.ID));


                if (_Query.Open())
                {
                    if (_Query.RowCount > 0)
                    {
                        // Clear runs before the new table is added because Record_Load reads
                        // Tables[0] of the shared _Data set.
                        _Eof = false;

                        Clear();

                        _Data.Tables.Add(_Query.Data);

                        // Record_Load takes only the first row; with the two-column key there
                        // should be at most one.
                        Record_Load();

                        return true;

                    }

                    else
                    {
                        // For a missing row the message logged differs from MsgError, which
                        // receives the query's own error text.
                        Metodos.Save_Msg(this, "No se encontró el registro", "ListKey");
                        this.MsgError = _Query.MSG_Error;

                        return false;

                    }
                }
                else
                {
                    Metodos.Save_Msg(this, _Query.MSG_Error, "ListKey");
                    this.MsgError = _Query.MSG_Error;

                    return false;

                }

            }
            catch (Exception e)
            {
                Metodos.Save_Msg(this, e.Message, "ListKey");
                this.MsgError = e.Message;

                return false;

            }


        }


        public bool ExistenEmpleadosIngDeduccion()
        {
            // Checks whether any employee listed in the load already has a temporary entry for the
            // same concept and type; it returns true only when at least one such match exists.
            try
            {
                // Inner join to the load's own detail lines, matched on the header's Empresa and
                // ID.
                TJoin _JoinExcelDet = new TJoin(TTipoJoin.Inner, "PL_CargaIngDed_Excel_detalle", "B");
                _JoinExcelDet.Where(new TField("B", "Empresa"), OperadoresFiltros.Igual, new TField("A", "Empresa"));
                _JoinExcelDet.Where(new TField("B", "ID"), OperadoresFiltros.Igual, new TField("A", "ID"));

                // Inner join to Pl_IngDedTemporales on company, concept (IngresoDeduccion = header
                // IngDed), Tipo and the detail line's Empleado; a load whose employees have no
                // temporary entries yields no rows.
                TJoin _JoinIngDeduccion = new TJoin(TTipoJoin.Inner, "Pl_IngDedTemporales", "C");
                _JoinIngDeduccion.Where(new TField("C", "Empresa"), OperadoresFiltros.Igual, new TField("A", "Empresa"));

                _JoinIngDeduccion.Where(new TField("C", "IngresoDeduccion"), OperadoresFiltros.Igual, new TField("A", "IngDed"));
                _JoinIngDeduccion.Where(new TField("C", "Tipo"), OperadoresFiltros.Igual, new TField("A", "Tipo"));

                _JoinIngDeduccion.Where(new TField("C", "Empleado"), OperadoresFiltros.Igual, new TField("B", "Empleado"));

                TQuery _Query = new TQuery(_Transaccion.Conexion);

                _Query.Selected(new TField("A", "Empresa"));
                _Query.Selected(new TField("A", "ID"));
                _Query.Selected(new TField("A", "Usuario_Crea"));
                _Query.Selected(new TField("A", "Fecha_crea"));
                _Query.Selected(new TField("A", "IngDed"));
                _Query.Selected(new TField("A", "Tipo"));
                _Query.Selected(new TField("A", "Estado"));
                _Query.Selected(new TField("A", "Usuario_aplica"));
                _Query.Selected(new TField("A", "Fecha_Aplica"));
                _Query.Selected(new TValue("", "IngDedNombre"));


                // One result row per matching detail/temporary pair, each carrying only header
                // columns, so ColsList can receive the same header several times.
                _Query.From(new TFrom("PL_CargaIngDed_Excel", "A", true));
                _Query.From(_JoinExcelDet);
                _Query.From(_JoinIngDeduccion);

                _Query.Where(new TField("A", "Empresa"), OperadoresFiltros.Igual, new TValue(Cols.Empresa));
                _Query.Where(new TField("A", "ID"), OperadoresFiltros.Igual, new TValue(Cols.ID));


                if (_Query.Open())
                {
                    if (_Query.RowCount > 0)
                    {
                        _Eof = false;

                        Clear();

                        _Data.Tables.Add(_Query.Data);

                        // Matches are appended to ColsList rather than loaded into Cols; callers
                        // mostly need the boolean, but the rows stay available.
                        Record_Load_List();

                        return true;

                    }

                    else
                    {
                        // Not-found is the normal "no conflicts" outcome here, yet it is still
                        // logged and returns false just like a query error.
                        Metodos.Save_Msg(this, "No se encontró el registro", "ListKey");
                        this.MsgError = _Query.MSG_Error;

                        return false;

                    }
                }
                else
                {
                    Metodos.Save_Msg(this, _Query.MSG_Error, "ExistenEmpleadosIngDeduccion");
                    this.MsgError = _Query.MSG_Error;

                    return false;

                }

            }
            catch (Exception e)
            {
                Metodos.Save_Msg(this, e.Message, "ExistenEmpleadosIngDeduccion");
                this.MsgError = e.Message;

                return false;

            }


        }



        public bool ListaArchivos()
        {
            // Lists every load of Cols.Empresa together with the concept name taken from
            // PL_Ingresos_Deducciones.
            try
            {


                // Inner join: a load whose IngDed has no matching row in PL_Ingresos_Deducciones
                // is left out of this list.
                TJoin _Join = new TJoin(TTipoJoin.Inner, "PL_Ingresos_Deducciones", "B");
                _Join.Where(new TField("B", "Empresa"), OperadoresFiltros.Igual, new TField("A", "Empresa"));
                _Join.Where(new TField("B", "ID"), OperadoresFiltros.Igual, new TField("A", "IngDed"));


                TQuery _Query = new TQuery(_Transaccion.Conexion);

                _Query.Selected(new TField("A", "Empresa"));
                _Query.Selected(new TField("A", "ID"));
                _Query.Selected(new TField("A", "Usuario_Crea"));
                _Query.Selected(new TField("A", "Fecha_crea"));
                _Query.Selected(new TField("A", "IngDed"));
                _Query.Selected(new TField("A", "Tipo"));
                _Query.Selected(new TField("A", "Estado"));
                _Query.Selected(new TField("A", "Usuario_aplica"));
                _Query.Selected(new TField("A", "Fecha_Aplica"));
                // The third argument aliases B.Nombre as IngDedNombre, the column name Record_Col
                // expects.
                _Query.Selected(new TField("B", "Nombre", "IngDedNombre"));
                    

                _Query.From(new TFrom("PL_CargaIngDed_Excel", "A", true));
                _Query.From(_Join);

                _Query.Where(new TField("A", "Empresa"), OperadoresFiltros.Igual, new TValue(Cols.Empresa));
             


                if (_Query.Open())
                {
                    if (_Query.RowCount > 0)
                    {
                        _Eof = false;

                        Clear();

                        _Data.Tables.Add(_Query.Data);

                        // Results go to ColsList; Cols ends up holding the last row read.
                        Record_Load_List();

                        return true;

                    }

                    else
                    {
                        Metodos.Save_Msg(this, "No se encontró el registro", "ListaArchivos");
                        this.MsgError = _Query.MSG_Error;

                        return false;

                    }
                }
                else
                {
                    Metodos.Save_Msg(this, _Query.MSG_Error, "ListaArchivos");
                    this.MsgError = _Query.MSG_Error;

                    return false;

                }

            }
            catch (Exception e)
            {
                Metodos.Save_Msg(this, e.Message, "ListaArchivos");
                this.MsgError = e.Message;

                return false;

            }


        }

        public bool ListaArchivos(int pEmpresa, DateTime pFechaInicio, DateTime pFechaFin, short pEstado)
        {
            // Lists a company's loads created inside a date range, optionally filtered by state,
            // newest first; pEstado = -1 means every state.
            try
            {


                // Left join, unlike the parameterless overload, so loads without a matching
                // concept are still returned.
                TJoin _Join = new TJoin(TTipoJoin.Left, "PL_Ingresos_Deducciones", "B");
                _Join.Where(new TField("B", "Empresa"), OperadoresFiltros.Igual, new TField("A", "Empresa"));
                _Join.Where(new TField("B", "ID"), OperadoresFiltros.Igual, new TField("A", "IngDed"));


                TQuery _Query = new TQuery(_Transaccion.Conexion);

                _Query.Selected(new TField("A", "Empresa"));
                _Query.Selected(new TField("A", "ID"));
                _Query.Selected(new TField("A", "Usuario_Crea"));
                _Query.Selected(new TField("A", "Fecha_crea"));
                _Query.Selected(new TField("A", "IngDed"));
                _Query.Selected(new TField("A", "Tipo"));
                _Query.Selected(new TField("A", "Estado"));
                _Query.Selected(new TField("A", "Usuario_aplica"));
                _Query.Selected(new TField("A", "Fecha_Aplica"));
                _Query.Selected(new TIsNull(new TField("B", "Nombre", "IngDedNombre"), new TValue("TODOS"), "IngDedNombre"));
                


                _Query.From(new TFrom("PL_CargaIngDed_Excel", "A", true));
                _Query.From(_Join);

                _Query.Where(new TField("A", "Empresa"), OperadoresFiltros.Igual, new TValue(pEmpresa));
                // Both bounds are inclusive and compare full date-times: if pFechaFin is midnight
                // of the last day, loads created later that day fall outside.
                _Query.Where(new TField("A", "Fecha_crea"), OperadoresFiltros.MayorOIgual, new TValue(pFechaInicio));
                _Query.Where(new TField("A", "Fecha_crea"), OperadoresFiltros.MenorOIgual, new TValue(pFechaFin));

                // These two clauses are joined by OR: Estado = pEstado OR pEstado = -1. With
                // pEstado 0 only Estado 0 rows pass; with -1 the second clause is always true and
                // the filter is disabled.
                _Query.WhereOR(false, true, new TWhere(new TField("A", "Estado"), OperadoresFiltros.Igual, new TValue(pEstado)));
                _Query.WhereOR(false, false, new TWhere(new TValue(pEstado), OperadoresFiltros.Igual, new TValue(-1)));



                // Newest loads come first in ColsList.
                _Query.OrdenBy(new TField("A", "Fecha_crea"), TipoOrden.Descendente);


                if (_Query.Open())
                {
                    if (_Query.RowCount > 0)
                    {
                        _Eof = false;

                        Clear();

                        _Data.Tables.Add(_Query.Data);

                        Record_Load_List();

                        return true;

                    }

                    else
                    {
                        Metodos.Save_Msg(this, "No se encontró el registro", "ListaArchivos");
                        this.MsgError = _Query.MSG_Error;

                        return false;

                    }
                }
                else
                {
                    Metodos.Save_Msg(this, _Query.MSG_Error, "ListaArchivos");
                    this.MsgError = _Query.MSG_Error;

                    return false;

                }

            }
            catch (Exception e)
            {
                Metodos.Save_Msg(this, e.Message, "ListaArchivos");
                this.MsgError = e.Message;

                return false;

            }


        }

        public bool Guardar()
        {

            // Inserts the header, which assigns Cols.ID, then the detail lines under that ID; the
            // order cannot be swapped because Guardar_Detalle reads Cols.ID.
            try
            {

                if (!Guardar_Encabezado())
                {
                    // A failing Next_Identity returns false without logging; this throw is what
                    // logs it under "Guardar".
                    throw new Exception(this.MsgError);
                }

                if (!Guardar_Detalle())
                {
                    // The header is already inserted at this point and stays unless the caller
                    // rolls back the transaction.
                    throw new Exception(this.MsgError);
                }

                return true;
            }
            catch (Exception e)
            {
                Metodos.Save_Msg(this, e.Message, "Guardar");
                this.MsgError = e.Message;

                return false;
            }


        }


        public bool Guardar_Encabezado()
        {

            try
            {

                // Whatever ID the caller put in Cols is replaced by a new consecutive number
                // before the insert.
                bool Result = true;

                TInsert _Insert = new TInsert(_Transaccion.Conexion);

                Cols.ID = Next_Identity();

                // -1 is Next_Identity's failure value; it has already set MsgError, so the method
                // simply returns.
                if (Cols.ID == -1)
                {
                    return false;
                }

                _Insert.Table = "PL_CargaIngDed_Excel";

                _Insert.Into("Empresa", new TValue(Cols.Empresa));
                _Insert.Into("ID", new TValue(Cols.ID));
                _Insert.Into("Usuario_Crea", new TValue(Cols.Usuario_Crea));
                // The creation date comes from the database server's clock, not from
                // Cols.Fecha_crea, and the record in Cols is not updated with it.
                _Insert.Into("Fecha_crea", new TGetDate());
                _Insert.Into("IngDed", new TValue(Cols.IngDed));
                _Insert.Into("Tipo", new TValue(Cols.Tipo));
                // Usuario_aplica and Fecha_Aplica are left out here; they are only filled when the
                // load is applied or modified.
                _Insert.Into("Estado", new TValue(Cols.Estado));




                if (!_Insert.Execute())
                {
                    Metodos.Save_Msg(this, _Insert.MSG_Error, "Guardar");
                    this.MsgError = _Insert.MSG_Error;

                    Result = false;
                }

                return Result;
            }
            catch (Exception e)
            {
                Metodos.Save_Msg(this, e.Message, "Guardar");
                this.MsgError = e.Message;

                return false;
            }


        }

        public bool Guardar_Detalle()
        {

            // Inserts each detail line of Cols.IngDedExcelDetalle under the header ID Cols.ID; an
            // empty collection inserts nothing and returns true.
            try
            {



                // One insert builder is reused for all lines; Clear after each success empties its
                // column list so the next line does not append to the previous values.
                TInsert _InsertDet = new TInsert(_Transaccion.Conexion);

                foreach (TRegCargaIngDedExceldetalle itemExceDetalle in Cols.IngDedExcelDetalle)
                {
                    _InsertDet.Table = "PL_CargaIngDed_Excel_detalle";
                    // Company, concept and type come from each detail item, while the ID always
                    // comes from the header, so items may carry values that differ from Cols.
                    _InsertDet.Into("Empresa", new TValue(itemExceDetalle.Empresa));
                    _InsertDet.Into("ID", new TValue(Cols.ID));
                    _InsertDet.Into("Cedula", new TValue(itemExceDetalle.Cedula));
                    _InsertDet.Into("Nombre", new TValue(itemExceDetalle.Nombre));
                    _InsertDet.Into("Empleado", new TValue(itemExceDetalle.Empleado));
                    _InsertDet.Into("MontoPorc", new TValue(itemExceDetalle.MontoPorc));
                    _InsertDet.Into("MontoAplica", new TValue(itemExceDetalle.MontoAplica));
                    _InsertDet.Into("Vigencia", new TValue(itemExceDetalle.Vigencia));
                    _InsertDet.Into("IngDed", new TValue(itemExceDetalle.IngDed));
                    _InsertDet.Into("Tipo", new TValue(itemExceDetalle.Tipo));


                    if (_InsertDet.Execute())
                    {
                        _InsertDet.Clear();
                    }
                    else
                    {
                        Metodos.Save_Msg(this, _InsertDet.MSG_Error, "Guardar");
                        this.MsgError = _InsertDet.MSG_Error;

                        // The first failing line stops the loop; lines inserted before it remain
                        // unless the caller rolls back.
                        return false;
                    }
                
                }

                return true;
            }
            catch (Exception e)
            {
                Metodos.Save_Msg(this, e.Message, "Guardar");
                this.MsgError = e.Message;

                return false;
            }


        }



        public bool Aplicar()
        {
            // Applying a load is left entirely to the PL_ArchivoCargaAplica procedure, which
            // receives company, load ID and applying user in that order.
            try
            {
                TStoreProcedure _Store = new TStoreProcedure(_Transaccion.Conexion);


                // ResultData false: the procedure is run for its effect and no result table is
                // read.
                _Store.ResultData = false;
                _Store.SpName = "PL_ArchivoCargaAplica";


                _Store.Param(new TValue(Cols.Empresa), TTipoParamSP.Input);
                _Store.Param(new TValue(Cols.ID), TTipoParamSP.Input);
                _Store.Param(new TValue(Cols.Usuario_aplica), TTipoParamSP.Input);


                if (_Store.Execute())
                {
                    // Success clears any earlier MsgError; unlike the other methods, neither
                    // branch here logs through Save_Msg.
                    this.MsgError = "";
                    return true;
                }
                else
                {
                    this.MsgError = _Store.MSG_Error;
                    return false;
                }

            }
            catch (Exception e)
            {
                this.MsgError = e.Message;
                return false;

            }

        }


        public bool Listar(ParamFilter pParam)
        {
            // Generic listing where each filter is optional: an Empresa or Id of 0 or less drops
            // that condition, so a filter with both at 0 returns every load of every company.
            try
            {

                TQuery _Query = new TQuery(_Transaccion.Conexion);

                _Query.Selected(new TField("A", "Empresa"));
                _Query.Selected(new TField("A", "ID"));
                _Query.Selected(new TField("A", "Usuario_Crea"));
                _Query.Selected(new TField("A", "Fecha_crea"));
                _Query.Selected(new TField("A", "IngDed"));
                _Query.Selected(new TField("A", "Tipo"));
                _Query.Selected(new TField("A", "Estado"));
                _Query.Selected(new TField("A", "Usuario_aplica"));
                _Query.Selected(new TField("A", "Fecha_Aplica"));
                // Empty literal so Record_Col can read IngDedNombre; unlike ListaArchivos, no
                // concept name is looked up.
                _Query.Selected(new TValue("", "IngDedNombre"));

                _Query.From(new TFrom("PL_CargaIngDed_Excel", "A", true));

                if (pParam.Empresa > 0)
                {
                    _Query.Where(new TField("A", "Empresa"), OperadoresFiltros.Igual, new TValue(pParam.Empresa));
                }

                if (pParam.Id > 0)
                {
                    _Query.Where(new TField("A", "ID"), OperadoresFiltros.Igual, new TValue(pParam.Id));
                }


                if (_Query.Open())
                {
                    if (_Query.RowCount > 0)
                    {
                        _Eof = false;

                        Clear();

                        _Data.Tables.Add(_Query.Data);

                        Record_Load_List();

                        return true;

                    }

                    else
                    {
                        /*Si la consulta no encuentra registros, retorna falso para indicar que no se encontró
                         registro acorde a los parámetros indicados.*/

                        this.MsgError = "No hay datos por mostrar";
                        // An empty result sets its own message and skips Save_Msg, so "no data" is
                        // not logged as an error.
                        return false;

                    }
                }
                else
                {
                    Metodos.Save_Msg(this, _Query.MSG_Error, "Listar");
                    this.MsgError = _Query.MSG_Error;

                    return false;

                }

            }
            catch (Exception e)
            {
                Metodos.Save_Msg(this, e.Message, "Listar");
                this.MsgError = e.Message;

                return false;

            }


        }


        private void Record_Load_List()
        {
            // Converts every row of the first table in _Data into a record and appends it to
            // ColsList.
            foreach (System.Data.DataRow item in base._Data.Tables[0].Rows)
            {

                TRegCargaIngDedExcel _Reg = new TRegCargaIngDedExcel();

                // Record_Col builds a new object on each call, so the list entries are distinct
                // instances even though each also becomes Cols in turn.
                _Reg = Record_Col(item);

                ColsList.Add(_Reg);

            }

        }

        /// <summary>
        /// Single-row counterpart of Record_Load_List: only the first row of Tables[0] is
        /// converted, and the caller guarantees at least one row exists.
        /// </summary>
        private void Record_Load()
        {
            this.Cols = new TRegCargaIngDedExcel();
            this.Cols = Record_Col(base._Data.Tables[0].Rows[0]);

        }

        private TRegCargaIngDedExcel Record_Col(System.Data.DataRow pItem)
        {

            // Record_Col writes into a fresh Cols and returns it, so any caller-set values in Cols
            // (such as the detail collection) are discarded.
            this.Cols = new TRegCargaIngDedExcel();

            // Field<T> casts must match the column types; non-nullable ones such as int, short and
            // DateTime throw InvalidCastException on a database NULL, which the calling method's
            // catch turns into a false result.
            this.Cols.Empresa = pItem.Field<int>("Empresa");
            this.Cols.ID = pItem.Field<int>("ID");
            this.Cols.Usuario_Crea = pItem.Field<string>("Usuario_Crea");
            this.Cols.Fecha_crea = pItem.Field<DateTime>("Fecha_crea");
            this.Cols.IngDed = pItem.Field<int>("IngDed");
            this.Cols.Tipo = pItem.Field<string>("Tipo");
            this.Cols.Estado = pItem.Field<short>("Estado");
            this.Cols.Usuario_aplica = pItem.Field<string>("Usuario_aplica");
            // Fecha_Aplica is read as nullable because loads that have not been applied have no
            // application date.
            this.Cols.Fecha_Aplica = pItem.Field<DateTime?>("Fecha_Aplica");

            this.Cols.IngDedNombre = pItem.Field<string>("IngDedNombre");
            // Any Estado above zero shows as "Aplicado", zero or negative as "Pendiente": 1 gives
            // "Aplicado", 0 gives "Pendiente".
            this.Cols.EstadoStr = this.Cols.Estado > 0 ? "Aplicado" : "Pendiente";

            return this.Cols;
        }




        public int Next_Identity()
        {

            // Gets the next load number for Cols.Empresa from PL_ConsecutivoWeb under the counter
            // key "CARGA_EXCEL_INGDED"; -1 signals failure, so Cols.Empresa must be set before
            // calling.
            try
            {
                int Result = -1;

                TStoreProcedure _Store = new TStoreProcedure(_Transaccion.Conexion);

                _Store.ResultData = true;
                _Store.SpName = "PL_ConsecutivoWeb";

                _Store.Param(new TValue(Cols.Empresa), TTipoParamSP.Input);
                _Store.Param(new TValue("CARGA_EXCEL_INGDED"), TTipoParamSP.Input);

                if (_Store.Execute())
                {
                    // The result table is renamed and any previous "Consecutivo" table is removed
                    // first, because adding a second table with the same name to _Data would throw
                    // a duplicate-name exception on repeated saves.
                    _Store.Data.TableName = "Consecutivo";

                    if (_Data.Tables.Contains("Consecutivo"))
                    {
                        _Data.Tables.Remove("Consecutivo");
                    }

                    _Data.Tables.Add(_Store.Data);


                    // The new ID is the first column of the first row; an empty result throws here
                    // and the catch returns -1.
                    Result = _Store.Data.Rows[0].Field<int>(0);
                }
                else
                {
                    this.MsgError = _Store.MSG_Error;
                    Result = -1;
                }


                return Result;
            }
            catch (Exception e)
            {
                Metodos.Save_Msg(this, e.Message, "Next_Identity");
                this.MsgError = e.Message;

                return -1;
            }



        }


    }
}
