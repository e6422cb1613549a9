/*
 * Reads and writes the payroll-type table pl_TipoPlanilla and related period tables for one
 * company through the shared connection in _Transaccion. Query results reach callers in one of two
 * ways: the Deme* methods build lists of TRegTipoPlanilla into ListaNumNominas, while ListKey and
 * ObtenerUltimaFechaCierre load rows into the base table _Data and then map them into Cols or
 * ColsList through Record_Col. ListKey, ModificarNumNomina and ObtenerUltimaFechaCierre take their
 * key values from Cols, so the caller must fill Cols first. Every method reports failure by
 * returning false (or an empty list or -1) and leaving a message in MsgError instead of throwing.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Data;
using WELVAVEX.AccesoDatos;
using WELVAVEX.AccesoTablas;
using WELVAVEX.Mensajes;

namespace WELVAVEX.Planillas
{
    /// <summary>
    /// Builds each statement with the TQuery, TInsert, TUpdate and TDelete helpers on the inherited
    /// connection; the key of pl_TipoPlanilla used throughout is the pair Empresa plus
    /// TipoPlanilla.
    /// </summary>
    public class TTipoPlanilla: TManagerTable
    {
        /// <summary>
        /// Result of the most recent successful DemePeriodos, DemeFechasAdelantoCesantia or
        /// DemePeriodoAguinaldo call; all three write it, so the last successful call wins, and a
        /// failed call leaves the previous list in place.
        /// </summary>
        public List<TRegTipoPlanilla> ListaNumNominas { get; set; }

        /// <summary>
        /// Holds both the key input for ListKey, ModificarNumNomina and ObtenerUltimaFechaCierre
        /// and the record that ListKey loads; Record_Col also overwrites it with each row it maps.
        /// </summary>
        public TRegTipoPlanilla Cols { get; set; }
        /// <summary>
        /// Filled by ObtenerUltimaFechaCierre through Record_Load_List, which only appends to it.
        /// </summary>
        public List<TRegTipoPlanilla> ColsList { get; set; }
        public TTipoPlanilla(Acceso_Generico pConexion)
            : base(pConexion)
        {
            // Stays null until one of the Deme* methods finds rows, so readers must check for null
            // before using it.
            this.ListaNumNominas = null;
            this.Cols = new TRegTipoPlanilla();
            this.ColsList = new List<TRegTipoPlanilla>();
            MsgError = "";
        }

        /// <summary>
        /// Lists the stored payroll periods of one payroll type from the history table, newest
        /// first, and stores them in ListaNumNominas; returns false when the query fails or finds
        /// no rows.
        /// </summary>
        public bool DemePeriodos(int pempresa,int ptipoplanilla) 
        {
            try
            {
                // Built locally and assigned only after every row is read, so an exception in the
                // loop leaves ListaNumNominas unchanged.
                List<TRegTipoPlanilla> TipoPlanillas = new List<TRegTipoPlanilla>();
                TCast vNumPer = new TCast(new TField("T", "NumNonima"), TypeField.Float);

                TQuery sQuery = new TQuery(_Transaccion.Conexion);
                sQuery.Selected(new TField("T", "NumNomina"));
                sQuery.Selected(new TField("T", "TipoPlanilla"));
                sQuery.Selected(new TField("T", "Mes"));
                sQuery.Selected(new TField("T", "Ano"));
                sQuery.Selected(new TField("T", "Desde"));
                sQuery.Selected(new TField("T", "Hasta"));
                // The history table pl_TipoPlanillaHisto, not pl_TipoPlanilla, so each row is one
                // past payroll run rather than the current setup.
                sQuery.From(new TFrom("pl_TipoPlanillaHisto", "T", true));

                // Both filters are equalities on the arguments, so a nonexistent company or type
                // simply yields no rows and the "no data" branch.
                sQuery.Where(new TField("T", "empresa"), OperadoresFiltros.Igual, new TValue(pempresa));
                sQuery.Where(new TField("T", "TipoPlanilla"), OperadoresFiltros.Igual, new TValue(ptipoplanilla));
                
                // Descending NumNomina puts the latest run at index 0 of the resulting list.
                sQuery.OrdenBy("T", "NumNomina", TipoOrden.Descendente);

                if (sQuery.Open())
                {
                    if (sQuery.RowCount > 0)
                    {
                        for (int i = 0; i < sQuery.Data.Rows.Count; i++)
                        {
                            TRegTipoPlanilla TipoPlanilla = new TRegTipoPlanilla();
                            // Every row from this query is tagged as an ordinary payroll so
                            // consumers of the list can tell it apart from the severance-advance
                            // and year-end bonus lists built below.
                            TipoPlanilla.TipoColilla = ETipoColilla.PlanillaOrdinarias;
                            // Field<int> throws on a NULL or non-int column; the catch below turns
                            // that into MsgError and false.
                            TipoPlanilla.NumNomina = sQuery.Data.Rows[i].Field<int>("NumNomina");
                            TipoPlanilla.TipoPlanilla = sQuery.Data.Rows[i].Field<int>("TipoPlanilla");
                            TipoPlanilla.Mes = sQuery.Data.Rows[i].Field<int>("Mes");
                            TipoPlanilla.Ano = sQuery.Data.Rows[i].Field<int>("Ano");
                            TipoPlanilla.FechaDesde = sQuery.Data.Rows[i].Field<DateTime>("Desde");
                            TipoPlanilla.FechaHasta = sQuery.Data.Rows[i].Field<DateTime>("Hasta");

                            TipoPlanillas.Add(TipoPlanilla);
                        }
                    }
                    else
                    {
                        // The empty case returns before ListaNumNominas is assigned, so the
                        // previous list survives.
                        MsgError = "No hay datos por mostrar";
                        return false;
                    }
                }
                else
                {
                    // When Open fails, MsgError is not touched here, so it keeps whatever value it
                    // had before.
                    return false;
                }
                this.ListaNumNominas = TipoPlanillas;

                if (this.ListaNumNominas != null)
                    return true;
                else
                    return false;
            }
            catch (Exception ex)
            {
                // Any exception, including type mismatches in Field<T>, is reported only through
                // MsgError and the false result.
                MsgError = ex.Message;
                return false;
            }
        }

        /// <summary>
        /// Lists the severance-advance runs of one payroll type and stores them in ListaNumNominas,
        /// following the same success, empty and failure paths as DemePeriodos.
        /// </summary>
        public bool DemeFechasAdelantoCesantia(int pempresa, int ptipoplanilla)
        {
            try
            {
                List<TRegTipoPlanilla> TipoPlanillas = new List<TRegTipoPlanilla>();
                
                TQuery sQuery = new TQuery(_Transaccion.Conexion);
                sQuery.Selected(new TField("A", "Id"));
                sQuery.Selected(new TField("A", "Empresa"));
                sQuery.Selected(new TField("A", "TipoPlanilla"));
                sQuery.Selected(new TField("A", "Fecha_Ejecucion"));
                sQuery.Selected(new TField("A", "Estado"));
                // Header table of severance advances; no ordering is requested, so the list order
                // is whatever the database returns.
                sQuery.From(new TFrom("Pl_Encabezado_AdelantoCesantia", "A", true));

                // Empresa and Estado are also selected above, but only Id, TipoPlanilla and
                // Fecha_Ejecucion are copied into the records.
                sQuery.Where(new TField("A", "empresa"), OperadoresFiltros.Igual, new TValue(pempresa));
                sQuery.Where(new TField("A", "TipoPlanilla"), OperadoresFiltros.Igual, new TValue(ptipoplanilla));

                if (sQuery.Open())
                {
                    if (sQuery.RowCount > 0)
                    {
                        for (int i = 0; i < sQuery.Data.Rows.Count; i++)
                        {
                            TRegTipoPlanilla TipoPlanilla = new TRegTipoPlanilla();
                            TipoPlanilla.id = sQuery.Data.Rows[i].Field<int>("Id");
                            // Tagged as a severance advance; such entries are identified by id and
                            // execution date rather than by month and year.
                            TipoPlanilla.TipoColilla = ETipoColilla.AdelantoCesantia;
                            // Empleado, Mes and Ano are set to zero because these rows are not
                            // tied to one employee or period.
                            TipoPlanilla.Empleado = 0;
                            TipoPlanilla.TipoPlanilla = sQuery.Data.Rows[i].Field<int>("TipoPlanilla");
                            TipoPlanilla.Mes = 0;
                            TipoPlanilla.Ano =0;
                            // Stored as text in day/month/year form, so any later comparison of
                            // these dates must parse it back or compare them as strings.
                            TipoPlanilla.Fecha_Ejecucion = sQuery.Data.Rows[i].Field<DateTime>("Fecha_Ejecucion").ToString("dd/MM/yyyy");

                            TipoPlanillas.Add(TipoPlanilla);
                        }
                    }
                    else
                    {
                        // No rows for this company and type counts as failure, and ListaNumNominas
                        // keeps its earlier content.
                        MsgError = "No hay datos por mostrar";
                        return false;
                    }
                }
                else
                {
                    return false;
                }
                this.ListaNumNominas = TipoPlanillas;

                if (this.ListaNumNominas != null)
                    return true;
                else
                    return false;
            }
            catch (Exception ex)
            {
                MsgError = ex.Message;
                return false;
            }
        }

        /// <summary>
        /// Reads the year-end bonus rows of one employee in one payroll type and turns each into a
        /// period range stored in ListaNumNominas.
        /// </summary>
        public bool DemePeriodoAguinaldo(int pempresa, int ptipoplanilla,int pempleado)
        {
            try
            {
                List<TRegTipoPlanilla> TipoPlanillas = new List<TRegTipoPlanilla>();

                TQuery sQuery = new TQuery(_Transaccion.Conexion);
                sQuery.Selected(new TField("A", "Empleado"));
                sQuery.Selected(new TField("A", "TipoPlanilla"));
                sQuery.Selected(new TField("A", "Ano"));
                sQuery.Selected(new TField("A", "Meses"));

                // The filter adds the employee to the company and type, so one call covers one
                // employee only.
                sQuery.From(new TFrom("PL_Aguinaldo", "A", true));
                sQuery.Where(new TField("A", "empresa"), OperadoresFiltros.Igual, new TValue(pempresa));
                sQuery.Where(new TField("A", "TipoPlanilla"), OperadoresFiltros.Igual, new TValue(ptipoplanilla));
                sQuery.Where(new TField("A", "empleado"), OperadoresFiltros.Igual, new TValue(pempleado));

                if (sQuery.Open())
                {
                    if (sQuery.RowCount > 0)
                    {
                        for (int i = 0; i < sQuery.Data.Rows.Count; i++)
                        {
                            TRegTipoPlanilla TipoPlanilla = new TRegTipoPlanilla();
                            // Tagged as the year-end bonus so consumers know to read MesHasta and
                            // AnoHasta as the end of the range.
                            TipoPlanilla.TipoColilla = ETipoColilla.Aguinaldo;
                            TipoPlanilla.Empleado = sQuery.Data.Rows[i].Field<int>("Empleado");
                            TipoPlanilla.TipoPlanilla = sQuery.Data.Rows[i].Field<int>("TipoPlanilla");
                            // The range always starts in month 12 of the year before the stored
                            // year; for a row with Ano = N and Meses = 11, the result runs from
                            // month 12 of N - 1 to month 11 of N.
                            TipoPlanilla.Mes = 12;
                            TipoPlanilla.Ano = sQuery.Data.Rows[i].Field<int>("Ano")-1;
                            // The stored month count is used directly as the closing month of the
                            // range.
                            TipoPlanilla.MesHasta = sQuery.Data.Rows[i].Field<int>("Meses");
                            TipoPlanilla.AnoHasta = sQuery.Data.Rows[i].Field<int>("Ano");

                            TipoPlanillas.Add(TipoPlanilla);
                        }
                    }
                    else
                    {
                        MsgError = "No hay datos por mostrar";
                        return false;
                    }
                }
                else
                {
                    return false;
                }
                // Reached only when at least one row was read, so the list assigned here is never
                // empty.
                this.ListaNumNominas = TipoPlanillas;

                if (this.ListaNumNominas != null)
                    return true;
                else
                    return false;
            }
            catch (Exception ex)
            {
                MsgError = ex.Message;
                return false;
            }
        }
        /// <summary>
        /// Updates every editable column of one payroll type, found by its Empresa and
        /// TipoPlanilla, from the given record; returns false and fills MsgError when the statement
        /// fails.
        /// </summary>
        public bool Modificar(TRegTipoPlanilla pTipoPlanilla)
        {
            bool bRet = true;
            
            #region Modify
            
            // Unlike the queries, no try/catch wraps this method, so an exception thrown while
            // building or running the update propagates to the caller.
            TUpdate sQuery = new TUpdate(_Transaccion.Conexion);

            sQuery.Table = "pl_TipoPlanilla";

            // NumNomina is written from the record as given, whereas ModificarNumNomina advances
            // it inside the database.
            sQuery.SetValue("NumNomina", new TValue(pTipoPlanilla.NumNomina));
            
            sQuery.SetValue("Descripcion", new TValue(pTipoPlanilla.Descripcion));

            sQuery.SetValue("Porc_Adelanto", new TValue(pTipoPlanilla.Porc_Adelanto));

            sQuery.SetValue("Horas_periodo", new TValue(pTipoPlanilla.Horas_periodo));

            sQuery.SetValue("Dias_periodo", new TValue(pTipoPlanilla.Dias_periodo));

            sQuery.SetValue("Periodicidad", new TValue(pTipoPlanilla.Periodicidad));

            sQuery.SetValue("DiaPago", new TValue(pTipoPlanilla.DiaPago));

            sQuery.SetValue("AnoProceso", new TValue(pTipoPlanilla.AnoProceso));

            sQuery.SetValue("MesProceso", new TValue(pTipoPlanilla.MesProceso));

            sQuery.SetValue("Desde", new TValue(pTipoPlanilla.FechaDesde));

            sQuery.SetValue("Hasta", new TValue(pTipoPlanilla.FechaHasta));

            sQuery.SetValue("Estado", new TValue(pTipoPlanilla.Estado));

            // State is updated here but is not among the columns Guardar inserts.
            sQuery.SetValue("State", new TValue(pTipoPlanilla.State));

            sQuery.SetValue("TipoRebajoVacaciones", new TValue(pTipoPlanilla.TipoRebajoVacaciones));

            sQuery.SetValue("AplicaDeduccionFijas", new TValue(pTipoPlanilla.AplicaDeduccionFijas));

            sQuery.SetValue("Dias_Laborados", new TValue(pTipoPlanilla.Dias_Laborados));

            // Both key conditions are needed; with only Empresa the update would overwrite every
            // payroll type of the company.
            sQuery.Where(new TField("Empresa"), OperadoresFiltros.Igual, new TValue(pTipoPlanilla.Empresa));
            
            sQuery.Where(new TField("TipoPlanilla"), OperadoresFiltros.Igual, new TValue(pTipoPlanilla.TipoPlanilla));
            
            // Execute reporting false is the only failure signal; the error is passed to
            // Metodos.Save_Msg with the method name and copied into MsgError.
            if (!sQuery.Execute())
            {
                Metodos.Save_Msg(this, sQuery.MSG_Error, "Modificar");
                MsgError = sQuery.MSG_Error;
                bRet = false;
            }            
            #endregion            
            return bRet;
        }
        /// <summary>
        /// Moves a payroll type on to its next run: adds one to NumNomina in the database and
        /// writes the new process year, month and date range from Cols.
        /// </summary>
        public bool ModificarNumNomina()
        {
            bool bRet = true;

            #region Modify

            TUpdate sQuery = new TUpdate(_Transaccion.Conexion);

            sQuery.Table = "pl_TipoPlanilla";

            // The increment is computed by the database from the current column value, so a stored
            // 41 becomes 42 without reading it first and regardless of Cols.NumNomina.
            sQuery.SetValue("NumNomina", new TExpOperation(new TField("NumNomina"), OperacionExp.Suma, new TValue(1)));

            // Cols must already hold the new period, for example after ListKey loaded the record
            // and the caller changed its process year, month and dates.
            sQuery.SetValue("AnoProceso", new TValue(Cols.AnoProceso));

            sQuery.SetValue("MesProceso", new TValue(Cols.MesProceso));

            sQuery.SetValue("Desde", new TValue(Cols.FechaDesde));

            sQuery.SetValue("Hasta", new TValue(Cols.FechaHasta));

            // The key also comes from Cols, so an unset Cols targets whatever its Empresa and
            // TipoPlanilla happen to hold.
            sQuery.Where(new TField("Empresa"), OperadoresFiltros.Igual, new TValue(Cols.Empresa));

            sQuery.Where(new TField("TipoPlanilla"), OperadoresFiltros.Igual, new TValue(Cols.TipoPlanilla));

            // Failure handling matches Modificar; a statement that matches no rows is not treated
            // as a failure here.
            if (!sQuery.Execute())
            {
                Metodos.Save_Msg(this, sQuery.MSG_Error, "ModificarNumNomina");
                MsgError = sQuery.MSG_Error;
                bRet = false;
            }
            #endregion
            return bRet;
        }

        /// <summary>
        /// Deletes the payroll type identified by the Empresa and TipoPlanilla of the given record;
        /// other fields of the record are ignored.
        /// </summary>
        public bool Eliminar(TRegTipoPlanilla pTipoPlanilla)
        {
            bool bRet = true;

            #region Delete

            TDelete sQuery = new TDelete(_Transaccion.Conexion);

            sQuery.Table = "pl_TipoPlanilla";

            // Both key conditions restrict the delete to a single payroll type of one company.
            sQuery.Where(new TField("Empresa"), OperadoresFiltros.Igual, new TValue(pTipoPlanilla.Empresa));

            sQuery.Where(new TField("TipoPlanilla"), OperadoresFiltros.Igual, new TValue(pTipoPlanilla.TipoPlanilla));

            // Returns false and fills MsgError only when Execute reports a failure.
            if (!sQuery.Execute())
            {
                Metodos.Save_Msg(this, sQuery.MSG_Error, "Eliminar");
                MsgError = sQuery.MSG_Error;
                bRet = false;
            }

            #endregion

            return bRet;
        }
        /// <summary>
        /// Inserts a new payroll type for the record's company, taking the TipoPlanilla number from
        /// GetNext_Identity rather than from the record.
        /// </summary>
        public bool Guardar(TRegTipoPlanilla pTipoPlanilla)
        {
            bool bRet = true;

            #region Insert
            TInsert sQuery = new TInsert(_Transaccion.Conexion);

            sQuery.Table = "pl_TipoPlanilla";
            sQuery.Into("Empresa", new TValue(pTipoPlanilla.Empresa));
            // GetNext_Identity runs its own MAX query before this insert; on a failed query it
            // returns -1, and that value is what would be inserted.
            sQuery.Into("TipoPlanilla", new TValue(GetNext_Identity(pTipoPlanilla)));
            // Values are copied as given; Guardar neither validates them nor fills
            // Corte_Realizado, the Usuario_* columns or State.
            sQuery.Into("NumNomina", new TValue(pTipoPlanilla.NumNomina));
            sQuery.Into("Descripcion", new TValue(pTipoPlanilla.Descripcion));
            sQuery.Into("Porc_Adelanto", new TValue(pTipoPlanilla.Porc_Adelanto));
            sQuery.Into("Horas_periodo", new TValue(pTipoPlanilla.Horas_periodo));
            sQuery.Into("Dias_periodo", new TValue(pTipoPlanilla.Dias_periodo));
            sQuery.Into("Periodicidad", new TValue(pTipoPlanilla.Periodicidad));
            sQuery.Into("DiaPago", new TValue(pTipoPlanilla.DiaPago));
            sQuery.Into("AnoProceso", new TValue(pTipoPlanilla.AnoProceso));
            sQuery.Into("MesProceso", new TValue(pTipoPlanilla.MesProceso));
            sQuery.Into("Desde", new TValue(pTipoPlanilla.FechaDesde));
            sQuery.Into("Hasta", new TValue(pTipoPlanilla.FechaHasta));
            sQuery.Into("Estado", new TValue(pTipoPlanilla.Estado));
            sQuery.Into("TipoRebajoVacaciones", new TValue(pTipoPlanilla.TipoRebajoVacaciones));
            sQuery.Into("AplicaDeduccionFijas", new TValue(pTipoPlanilla.AplicaDeduccionFijas));
            sQuery.Into("Dias_Laborados", new TValue(pTipoPlanilla.Dias_Laborados));

            // The number assigned to the new type is not written back into pTipoPlanilla, so
            // callers that need it must query again.
            if (!sQuery.Execute())
            {
                Metodos.Save_Msg(this, sQuery.MSG_Error, "Guardar");
                MsgError = sQuery.MSG_Error;
                bRet = false;
            }

            #endregion

            return bRet;
        }
        /// <summary>
        /// Returns the payroll types matching a filter record, sorted by description; each filter
        /// field only adds a condition when it is set.
        /// </summary>
        public List<TRegTipoPlanilla> Listar(TRegTipoPlanilla pTipoPlanilla)
        {
            // The list is returned even on failure, so an empty result can mean no matches or a
            // failed query; only the latter sets MsgError.
            List<TRegTipoPlanilla> oLis = new List<TRegTipoPlanilla>();

            TQuery sQuery = new TQuery(_Transaccion.Conexion);

            sQuery.Selected(new TField("A", "Empresa"));
            sQuery.Selected(new TField("A", "TipoPlanilla"));
            sQuery.Selected(new TField("A", "NumNomina"));
            sQuery.Selected(new TField("A", "Descripcion"));
            sQuery.Selected(new TField("A", "Porc_Adelanto"));
            sQuery.Selected(new TField("A", "Horas_periodo"));
            sQuery.Selected(new TField("A", "Dias_periodo"));
            sQuery.Selected(new TField("A", "Periodicidad"));
            sQuery.Selected(new TField("A", "DiaPago"));
            sQuery.Selected(new TField("A", "AnoProceso"));
            sQuery.Selected(new TField("A", "MesProceso"));
            sQuery.Selected(new TField("A", "Desde"));
            sQuery.Selected(new TField("A", "Hasta"));
            sQuery.Selected(new TField("A", "Estado"));
            sQuery.Selected(new TField("A", "State"));
            sQuery.Selected(new TField("A", "TipoRebajoVacaciones"));
            sQuery.Selected(new TField("A", "AplicaDeduccionFijas"));
            sQuery.Selected(new TField("A", "Dias_Laborados"));
            sQuery.From(new TFrom("pl_TipoPlanilla", "A", true));
            
            #region Filtros
            // Numeric filters apply only when above zero and string filters only when non-null and
            // non-empty; for example Empresa 3 with everything else unset lists all types of
            // company 3.
            if (pTipoPlanilla.Empresa > 0)
            {
                sQuery.Where(new TField("A", "Empresa"), OperadoresFiltros.Igual, new TValue(pTipoPlanilla.Empresa));
            }
            if (pTipoPlanilla.TipoPlanilla > 0)
            {
                sQuery.Where(new TField("A", "TipoPlanilla"), OperadoresFiltros.Igual, new TValue(pTipoPlanilla.TipoPlanilla));
            }
            if (pTipoPlanilla.NumNomina > 0)
            {
                sQuery.Where(new TField("A", "NumNomina"), OperadoresFiltros.Igual, new TValue(pTipoPlanilla.NumNomina));
            }
            // Description is matched by equality, not by a partial match.
            if (pTipoPlanilla.Descripcion != null && pTipoPlanilla.Descripcion != "")
            {
                sQuery.Where(new TField("A", "Descripcion"), OperadoresFiltros.Igual, new TValue(pTipoPlanilla.Descripcion));
            }
            if (pTipoPlanilla.Porc_Adelanto > 0)
            {
                sQuery.Where(new TField("A", "Porc_Adelanto"), OperadoresFiltros.Igual, new TValue(pTipoPlanilla.Porc_Adelanto));
            }
            if (pTipoPlanilla.Horas_periodo > 0)
            {
                sQuery.Where(new TField("A", "Horas_periodo"), OperadoresFiltros.Igual, new TValue(pTipoPlanilla.Horas_periodo));
            }
            if (pTipoPlanilla.Dias_periodo > 0)
            {
                sQuery.Where(new TField("A", "Dias_periodo"), OperadoresFiltros.Igual, new TValue(pTipoPlanilla.Dias_periodo));
            }
            if (pTipoPlanilla.Periodicidad > 0)
            {
                sQuery.Where(new TField("A", "Periodicidad"), OperadoresFiltros.Igual, new TValue(pTipoPlanilla.Periodicidad));
            }
            if (pTipoPlanilla.DiaPago > 0)
            {
                sQuery.Where(new TField("A", "DiaPago"), OperadoresFiltros.Igual, new TValue(pTipoPlanilla.DiaPago));
            }
            if (pTipoPlanilla.AnoProceso > 0)
            {
                sQuery.Where(new TField("A", "AnoProceso"), OperadoresFiltros.Igual, new TValue(pTipoPlanilla.AnoProceso));
            }
            if (pTipoPlanilla.MesProceso > 0)
            {
                sQuery.Where(new TField("A", "MesProceso"), OperadoresFiltros.Igual, new TValue(pTipoPlanilla.MesProceso));
            }
            if (pTipoPlanilla.Estado != null && pTipoPlanilla.Estado != "")
            {
                sQuery.Where(new TField("A", "Estado"), OperadoresFiltros.Igual, new TValue(pTipoPlanilla.Estado));
            }
            if (pTipoPlanilla.State != null && pTipoPlanilla.State != "")
            {
                sQuery.Where(new TField("A", "State"), OperadoresFiltros.Igual, new TValue(pTipoPlanilla.State));
            }
            if (pTipoPlanilla.TipoRebajoVacaciones > 0)
            {
                sQuery.Where(new TField("A", "TipoRebajoVacaciones"), OperadoresFiltros.Igual, new TValue(pTipoPlanilla.TipoRebajoVacaciones));
            }
            if (pTipoPlanilla.AplicaDeduccionFijas > 0)
            {
                sQuery.Where(new TField("A", "AplicaDeduccionFijas"), OperadoresFiltros.Igual, new TValue(pTipoPlanilla.AplicaDeduccionFijas));
            }
            // FechaDesde, FechaHasta and the Usuario_* columns have no filter, so dates cannot
            // narrow this listing.
            if (pTipoPlanilla.Dias_Laborados != null && pTipoPlanilla.Dias_Laborados != "")
            {
                sQuery.Where(new TField("A", "Dias_Laborados"), OperadoresFiltros.Igual, new TValue(pTipoPlanilla.Dias_Laborados));
            }
            #endregion

            #region Orden de Resultados
            // Sorting by description gives a stable, readable order for pick lists.
            sQuery.OrdenBy("A", "Descripcion", TipoOrden.Ascendente);
            #endregion

            // A failed Open goes to the else branch; an empty result skips the loop and returns
            // the empty list.
            if (sQuery.Open())
                {
                    if (sQuery.RowCount > 0)
                    {
                        // No try/catch here, so a NULL or mistyped column makes Field<T> throw to
                        // the caller.
                        foreach (DataRow oItem in sQuery.Data.Rows)
                        {
                            TRegTipoPlanilla oReg = new TRegTipoPlanilla();
                            oReg.Empresa = oItem.Field<int>("Empresa");
                            oReg.TipoPlanilla = oItem.Field<int>("TipoPlanilla");
                            oReg.NumNomina = oItem.Field<int>("NumNomina");
                            oReg.Descripcion = oItem.Field<String>("Descripcion");
                            oReg.Porc_Adelanto = oItem.Field<decimal>("Porc_Adelanto");
                            oReg.Horas_periodo = oItem.Field<decimal>("Horas_periodo");
                            oReg.Dias_periodo = oItem.Field<decimal>("Dias_periodo");
                            oReg.Periodicidad = oItem.Field<int>("Periodicidad");
                            oReg.DiaPago = oItem.Field<int>("DiaPago");
                            oReg.AnoProceso = oItem.Field<int>("AnoProceso");
                            oReg.MesProceso = oItem.Field<int>("MesProceso");
                            oReg.FechaDesde = oItem.Field<DateTime>("Desde");
                            oReg.FechaHasta = oItem.Field<DateTime>("Hasta");
                            oReg.Estado = oItem.Field<String>("Estado");
                            oReg.State = oItem.Field<String>("State");
                            // Read as Int16, so the database column must be a smallint; a
                            // different integer type makes Field throw.
                            oReg.TipoRebajoVacaciones = oItem.Field<Int16>("TipoRebajoVacaciones");
                            oReg.AplicaDeduccionFijas = oItem.Field<Int16>("AplicaDeduccionFijas");
                            oReg.Dias_Laborados = oItem.Field<String>("Dias_Laborados");
                            
                            oLis.Add(oReg);
                        }
                    }
                }
            else
            {
                // The error is logged and kept in MsgError, and the caller still receives the
                // empty list.
                Metodos.Save_Msg(this, sQuery.MSG_Error, "Listar");
                MsgError = sQuery.MSG_Error;
            }

            // Callers should check MsgError when they need to tell a query failure from an empty
            // result.
            return oLis;
        }
        /// <summary>
        /// Loads the single payroll type keyed by Cols.Empresa and Cols.TipoPlanilla into the base
        /// table and then into Cols; returns false when it is not found or the query fails.
        /// </summary>
        public bool ListKey()
        {
            try
            {
                TRegTipoPlanilla oLis = new TRegTipoPlanilla();

                TQuery sQuery = new TQuery(_Transaccion.Conexion);

                sQuery.Selected(new TField("A", "Empresa"));
                sQuery.Selected(new TField("A", "TipoPlanilla"));
                sQuery.Selected(new TField("A", "NumNomina"));
                sQuery.Selected(new TField("A", "Descripcion"));
                sQuery.Selected(new TField("A", "Porc_Adelanto"));
                sQuery.Selected(new TField("A", "Horas_periodo"));
                sQuery.Selected(new TField("A", "Dias_periodo"));
                sQuery.Selected(new TField("A", "Periodicidad"));
                sQuery.Selected(new TField("A", "DiaPago"));
                sQuery.Selected(new TField("A", "AnoProceso"));
                sQuery.Selected(new TField("A", "MesProceso"));
                sQuery.Selected(new TField("A", "Desde"));
                sQuery.Selected(new TField("A", "Hasta"));
                sQuery.Selected(new TField("A", "Estado"));
                sQuery.Selected(new TField("A", "State"));
                sQuery.Selected(new TField("A", "TipoRebajoVacaciones"));
                sQuery.Selected(new TField("A", "AplicaDeduccionFijas"));
                sQuery.Selected(new TField("A", "Dias_Laborados"));
                // These three audit columns are selected only here, so Record_Col fills them only
                // when called after this query.
                sQuery.Selected(new TField("A", "Corte_Realizado"));
                sQuery.Selected(new TField("A", "Usuario_Modifica"));
                sQuery.Selected(new TField("A", "Usuario_Fecha_Actualiza"));

                sQuery.From(new TFrom("Pl_TipoPlanilla", "A", true));

                
                #region Filtros

                // The key is read from Cols, so the caller must set Cols.Empresa and
                // Cols.TipoPlanilla before calling.
                sQuery.Where(new TField("A", "Empresa"), OperadoresFiltros.Igual, new TValue(Cols.Empresa));
                sQuery.Where(new TField("A", "TipoPlanilla"), OperadoresFiltros.Igual, new TValue(Cols.TipoPlanilla));

                #endregion

                if (sQuery.Open())
                {
                    // The first row is taken as the match; the filter on the full key is expected
                    // to yield one.
                    if (sQuery.RowCount > 0)
                    {
                        // The cursor flag is reset and the base tables cleared before the new
                        // result is added, so _Data.Tables[0] in Record_Load is this query's
                        // table.
                        _Eof = false;
                        Clear();
                        _Data.Tables.Add(sQuery.Data);
                        Record_Load();
                        return true;
                    }
                    else
                    {
                        // The log gets a fixed not-found text, while MsgError takes the query's
                        // own error text.
                        Metodos.Save_Msg(this, "No se encontró el registro", "ListKey");
                        MsgError = sQuery.MSG_Error;
                        return false;
                    }
                }
                else
                {
                    Metodos.Save_Msg(this, sQuery.MSG_Error, "ListKey");
                    MsgError = sQuery.MSG_Error;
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
        /// Loads into ColsList one start date per distinct process year and month among the
        /// company's payroll types that have at least one employee with Estado 'A'.
        /// </summary>
        public bool ObtenerUltimaFechaCierre()
        {
            try
            {
                // The inner join drops payroll types that have no matching employee, so unused
                // types never appear.
                TJoin JoinPlanilla = new TJoin(TTipoJoin.Inner, "PL_Empleados", "B"); //Join
                JoinPlanilla.Where(new TField("A", "Empresa"), OperadoresFiltros.Igual, new TField("B", "Empresa"));
                JoinPlanilla.Where(new TField("A", "TipoPlanilla"), OperadoresFiltros.Igual, new TField("B", "TipoPlanilla")); //Join con B
                // The active-employee condition sits in the join, so it filters employees before
                // duplicates are removed.
                JoinPlanilla.Where(new TField("B", "Estado"), OperadoresFiltros.Igual, new TValue("A"));
                
                TQuery sQuery = new TQuery(_Transaccion.Conexion);

                // Each employee row repeats its type's values; DISTINCT collapses them to one row
                // per distinct date.
                sQuery.Distinct = true;
                // Builds text from AnoProceso and MesProceso cast to float, joined by "/" and
                // followed by "01", and converts it to a datetime named Desde, so the result is
                // day one of the process month.
                sQuery.Selected(new TConvertToDatetime(new TConcat(new TConcat(new TCast(new TField("A", "AnoProceso"), TypeField.Float), new TCast(new TField("A", "MesProceso"), TypeField.Float), "/"), new TValue("01"), "Desde", "/"),"111","Desde"));
                sQuery.From(new TFrom("Pl_TipoPlanilla", "A", true));
                // Table A is the payroll-type table and B the employee table from the join above.
                sQuery.From(JoinPlanilla);

                #region Filtros

                // Only the company comes from Cols; the type is not filtered, so all of the
                // company's types take part.
                sQuery.Where(new TField("A", "Empresa"), OperadoresFiltros.Igual, new TValue(Cols.Empresa));
            
                #endregion

                if (sQuery.Open())
                {
                    if (sQuery.RowCount > 0)
                    {
                        _Eof = false;
                        Clear();
                        _Data.Tables.Add(sQuery.Data);
                        // The result holds only the Desde column, so each mapped record has
                        // FechaDesde set and every other field at its default.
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
                    Metodos.Save_Msg(this, sQuery.MSG_Error, "ObtenerUltimaFechaCierre");
                    MsgError = sQuery.MSG_Error;
                    return false;
                }

            }
            catch (Exception ex)
            {
                Metodos.Save_Msg(this, ex.Message, "ObtenerUltimaFechaCierre");
                MsgError = ex.Message;
                return false;
            }
        }
        /// <summary>
        /// Maps every row of the first base table into records and appends them to ColsList without
        /// emptying it first, so repeated calls accumulate entries.
        /// </summary>
        private void Record_Load_List()
        {
            // Record_Col replaces Cols on each row, so after the loop Cols holds the last row.
            foreach (DataRow oItem in _Data.Tables[0].Rows)
            {
                TRegTipoPlanilla Val = new TRegTipoPlanilla();
                Val = Record_Col(oItem);
                ColsList.Add(Val);
            }
        }

        /// <summary>
        /// Maps only the first row of the first base table into Cols; an empty table would throw on
        /// the row index.
        /// </summary>
        private void Record_Load()
        {
            Cols = new TRegTipoPlanilla();
            // Assumes a caller such as ListKey has just added a table with at least one row.
            DataRow oItem = _Data.Tables[0].Rows[0];
            Cols = Record_Col(oItem);
        }
        /// <summary>
        /// Converts one row into a new record, taking each field from its column when the row's
        /// table has it and from a default otherwise, so rows from narrower queries map without
        /// errors.
        /// </summary>
        private TRegTipoPlanilla Record_Col(DataRow pItem)
        {
            // The new record is assigned to Cols itself, so every call also changes what Cols
            // holds.
            Cols = new TRegTipoPlanilla();
            // Columns.Contains only checks that the column exists; a NULL value in an existing
            // column still makes Field<T> throw for value types.
            Cols.Empresa = pItem.Table.Columns.Contains("Empresa") ? pItem.Field<int>("Empresa") : 0;
            Cols.TipoPlanilla = pItem.Table.Columns.Contains("TipoPlanilla") ? pItem.Field<int>("TipoPlanilla") : 0;
            Cols.NumNomina = pItem.Table.Columns.Contains("NumNomina") ? pItem.Field<int>("NumNomina") : 0;
            Cols.Descripcion = pItem.Table.Columns.Contains("Descripcion") ? pItem.Field<String>("Descripcion") : "";
            Cols.Porc_Adelanto = pItem.Table.Columns.Contains("Porc_Adelanto") ? pItem.Field<decimal>("Porc_Adelanto") : 0;
            Cols.Horas_periodo = pItem.Table.Columns.Contains("Horas_periodo") ? pItem.Field<decimal>("Horas_periodo") : 0;
            Cols.Dias_periodo = pItem.Table.Columns.Contains("Dias_periodo") ? pItem.Field<decimal>("Dias_periodo") : 0;
            Cols.Periodicidad = pItem.Table.Columns.Contains("Periodicidad") ? pItem.Field<int>("Periodicidad") : 0;
            Cols.DiaPago = pItem.Table.Columns.Contains("DiaPago") ? pItem.Field<int>("DiaPago") : 0;
            Cols.AnoProceso = pItem.Table.Columns.Contains("AnoProceso") ? pItem.Field<int>("AnoProceso") : 0;
            Cols.MesProceso = pItem.Table.Columns.Contains("MesProceso") ? pItem.Field<int>("MesProceso") : 0;
            // A missing date column defaults to the first day of 1900, not to DateTime.MinValue.
            Cols.FechaDesde = pItem.Table.Columns.Contains("Desde") ? pItem.Field<DateTime>("Desde") : new DateTime(1900, 1, 1);
            Cols.FechaHasta = pItem.Table.Columns.Contains("Hasta") ? pItem.Field<DateTime>("Hasta") : new DateTime(1900, 1, 1);
            Cols.Estado = pItem.Table.Columns.Contains("Estado") ? pItem.Field<String>("Estado") : "";
            Cols.State = pItem.Table.Columns.Contains("State") ? pItem.Field<String>("State") : "";
            Cols.TipoRebajoVacaciones = pItem.Table.Columns.Contains("TipoRebajoVacaciones") ? pItem.Field<Int16>("TipoRebajoVacaciones") : (short)0;
            Cols.AplicaDeduccionFijas = pItem.Table.Columns.Contains("AplicaDeduccionFijas") ? pItem.Field<Int16>("AplicaDeduccionFijas") : (short)0;
            Cols.Dias_Laborados = pItem.Table.Columns.Contains("Dias_Laborados") ? pItem.Field<String>("Dias_Laborados") : "";
            // Read as an int and converted, so any nonzero value becomes true and zero becomes
            // false.
            Cols.Corte_Realizado = pItem.Table.Columns.Contains("Corte_Realizado") ? Convert.ToBoolean(pItem.Field<int>("Corte_Realizado")) : false;
            Cols.Usuario_Modifica = pItem.Table.Columns.Contains("Usuario_Modifica") ? pItem.Field<string>("Usuario_Modifica") : "";
            Cols.Usuario_Fecha_Actualiza = pItem.Table.Columns.Contains("Usuario_Fecha_Actualiza") ? pItem.Field<DateTime>("Usuario_Fecha_Actualiza") : new DateTime(1900, 1, 1);

            return Cols;
        }
        /// <summary>
        /// Computes the next TipoPlanilla number for the record's company as the current maximum
        /// plus one, starting at 1 when the company has none; returns -1 when the query fails.
        /// </summary>
        public int GetNext_Identity(TRegTipoPlanilla pTipoPlanilla)
        {
            int oId = -1;

            TRegTipoPlanilla oReg = new TRegTipoPlanilla();

            TQuery sQuery = new TQuery(_Transaccion.Conexion);

            // An aggregate with no GROUP BY always yields one row, NULL when the company has no
            // types, which makes the Rows[0] access below valid.
            sQuery.Selected(new TMax(new TField("A", "TipoPlanilla"), "Maximo"));
            sQuery.From(new TFrom("pl_TipoPlanilla", "A", true));
            sQuery.Where(new TField("A", "Empresa"), OperadoresFiltros.Igual, new TValue(pTipoPlanilla.Empresa));

            if (sQuery.Open())
            {
                // A NULL maximum means the company has no payroll types yet, so numbering starts
                // at 1.
                if (sQuery.Data.Rows[0].IsNull("Maximo"))
                {
                    oId = 1;
                }
                else
                {
                    // For a company whose highest type is 4, the method returns 5.
                    oId = sQuery.Data.Rows[0].Field<int>("Maximo");
                    oId++;
                }
            }
            else
            {
                // The log entry uses the name "List" rather than this method's name, and oId stays
                // -1.
                Metodos.Save_Msg(this, sQuery.MSG_Error, "List");
                MsgError = sQuery.MSG_Error;
            }

            return oId;
        }
    }
}
