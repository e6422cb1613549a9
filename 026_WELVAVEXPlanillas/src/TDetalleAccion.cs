/*
 * Loads one personnel action for an employee from the database and turns it into a display record
 * of a number, a date, a type label, a comment and two summary lines of text. getDetalleAccion
 * maps a short action code to a label and calls the matching detail reader. Each reader builds a
 * TQuery, most of them joined to the RH_AccionPersonal header by empresa, empleado and Numero, and
 * copies the first result row into colsDetalle. Errors and empty results are written to MsgError
 * on a fresh record instead of being thrown. Two month-and-year readers append every matching row
 * to colsList. A stored-procedure wrapper applies vacation days.
 */
using WELVAVEX.AccesoTablas;
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;


namespace WELVAVEX.Planillas
{
    /// <summary>
    /// The connection passed to the constructor goes to TManagerTable, which supplies the
    /// _Transaccion used by every query below. Results come back through the colsDetalle and
    /// colsList properties rather than through return values, so a caller reads colsDetalle (and
    /// its MsgError) after each call. Because that state sits on the instance, one instance should
    /// not serve overlapping calls.
    /// </summary>
    public class TDetalleAccion : TManagerTable
    {
        /// <summary>
        /// Holds the record from the latest detail call. Each branch that runs a query replaces the
        /// whole object instead of editing its fields, so values from an earlier action never mix
        /// with a later one. A non-empty MsgError on it means the lookup failed or found nothing.
        /// </summary>
        public TRegDetalleAccion colsDetalle { get; set; }

        /// <summary>
        /// Filled only by getDetallePermisoPorAnioyMes and getIncapacidadPorAnioyMes, which append
        /// to it and never clear it. Two calls on one instance therefore leave both result sets in
        /// the list. An empty or failed query appends a single record that carries only MsgError.
        /// </summary>
        public List<TRegDetalleAccion> colsList { get; set; }

        /// <summary>
        /// Creates both result holders up front so that reading colsDetalle or colsList before any
        /// query returns an empty record or an empty list, not null.
        /// </summary>
        public TDetalleAccion(Acceso_Generico pConexion) : base(pConexion)
        {
            colsDetalle = new TRegDetalleAccion();
            this.colsList = new List<TRegDetalleAccion>();
        }

        //acciones----------------------------------------------------
        public void getDetalleAumento(int empresa_id, int empleado_id, int NumeroAccion, string tipoAccion, string Version)
        {
            // Reads one salary raise from RH_Aumentos together with its action header and fills
            // colsDetalle with the old and new salary and the percent change. Any exception,
            // including a failed conversion of a null column, is caught at the end and turned into
            // MsgError. Version is not consulted here.
            try
            {
                // Inner join to the header on all three key columns. A raise row with no matching
                // header produces no result row, and the method then reports that there is no
                // data.
                TJoin j1 = new TJoin(TTipoJoin.Inner, "RH_AccionPersonal", "AC");
                j1.Where(new TField("AC", "empresa"), OperadoresFiltros.Igual, new TField("A", "empresa"));
                j1.Where(new TField("AC", "empleado"), OperadoresFiltros.Igual, new TField("A", "empleado"));
                j1.Where(new TField("AC", "Numero"), OperadoresFiltros.Igual, new TField("A", "Numero"));

                TQuery q = new TQuery(_Transaccion.Conexion);
                q.Selected(new TField("A","Empleado"));
                q.Selected(new TField("A","Numero"));
                q.Selected(new TField("A","SalarioAnterior"));
                q.Selected(new TField("A", "SalarioActual"));
                q.Selected(new TField("A", "Tipo"));
                q.Selected(new TField("AC", "Comentario"));
                q.Selected(new TField("AC", "Estado"));
                q.Selected(new TField("AC", "Fecha"));

                // RH_Aumentos is the driving table under alias A, and the join conditions above
                // refer to that alias. The alias must stay "A" or the join text will point at a
                // missing alias.
                q.From(new TFrom("RH_Aumentos", "A", true));
                q.From(j1);

                // The three filters together pick a single action: employee, company and the
                // action number, which is unique within that pair as far as this query assumes.
                // Only row 0 is read afterwards, so any further rows are ignored.
                q.Where(new TField("A", "empleado"), OperadoresFiltros.Igual, new TValue(empleado_id));
                q.Where(new TField("A", "empresa"), OperadoresFiltros.Igual, new TValue(empresa_id));
                q.Where(new TField("A", "Numero"), OperadoresFiltros.Igual, new TValue(NumeroAccion));

                // Open returns false when the query itself fails. In that case the provider's
                // MSG_Error text is copied to MsgError so that the caller can show it.
                if (q.Open())
                {
                    if (q.RowCount > 0)
                    {
                        this.colsDetalle = new TRegDetalleAccion();
                        // Numero is converted with Convert.ToInt32, which throws on a DBNull
                        // value. The catch block then replaces this half-filled record with an
                        // error-only one.
                        this.colsDetalle.Numero = Convert.ToInt32(q.Data.Rows[0]["Numero"]);
                        // The custom format prints day, month and a four-digit year. The "/" in
                        // the pattern is replaced by the current culture's date separator, so the
                        // output can differ between machines.
                        this.colsDetalle.Fecha = Convert.ToDateTime(q.Data.Rows[0]["Fecha"]).ToString("dd/MM/yyyy");
                        // Tipo takes the readable label passed in by getDetalleAccion, such as
                        // "Aumentos de Salario", and not the code stored in the header row.
                        this.colsDetalle.Tipo = tipoAccion;
                        // Field<string> returns null for a DBNull comment instead of throwing, so
                        // an empty comment does not abort the method.
                        this.colsDetalle.Comentario = q.Data.Rows[0].Field<string>("Comentario");
                        this.colsDetalle.Saldo_Anterior = Convert.ToDecimal(q.Data.Rows[0]["SalarioAnterior"]);
                        this.colsDetalle.Saldo_Nuevo = Convert.ToDecimal(q.Data.Rows[0]["SalarioActual"]);
                        // Percent change relative to the old salary. For example, old 1000 and new
                        // 1100 give (100 * 100) / 1000 = 10. An old salary of zero makes the
                        // decimal division throw DivideByZeroException, and the catch block
                        // reports that message in MsgError.
                        this.colsDetalle.Variacion = ((this.colsDetalle.Saldo_Nuevo - this.colsDetalle.Saldo_Anterior) * 100) / this.colsDetalle.Saldo_Anterior;
                        // The "0,0.00" pattern groups thousands and keeps at least two integer
                        // digits. For example, 1234.5 prints as "1,234.50", while 5 prints as
                        // "05.00". Group and decimal marks follow the current culture.
                        this.colsDetalle.Detalle1 = "Salario Anterior:" + string.Format("{0:0,0.00}", this.colsDetalle.Saldo_Anterior) + "  Salario Actual : " + string.Format("{0:0,0.00}", this.colsDetalle.Saldo_Nuevo);
                        // Uses the same pattern as the salaries. The variation of 10 from the
                        // example above prints as "Variacion :10.00%", and a drop in salary prints
                        // with a leading minus sign.
                        this.colsDetalle.Detalle2 = "Variacion :" +  string.Format("{0:0,0.00}", this.colsDetalle.Variacion) + "%";
                    }
                    else
                    {
                        // The query ran but matched nothing. The record is new and empty apart
                        // from this fixed message, so Numero and Fecha keep their defaults.
                        this.colsDetalle = new TRegDetalleAccion();
                        this.colsDetalle.MsgError = "No hay datos que mostrar";
                    }                  

                }
                else
                {
                    this.colsDetalle = new TRegDetalleAccion();
                    this.colsDetalle.MsgError = q.MSG_Error;
                }
            }
            catch (Exception ex)
            {
                // Catches everything thrown while building, running or reading the query, so this
                // method never throws to its caller. The exception text is the only trace that is
                // kept.
                this.colsDetalle = new TRegDetalleAccion();
                this.colsDetalle.MsgError = ex.Message;
            }
        }

        public void getDetalleCambioPuesto(int empresa_id, int empleado_id, int NumeroAccion, string tipoAccion, string Version)
        {
            // Reads a job change from RH_CambioPuestos and shows the previous and the new job
            // descriptions. Version is ignored.
            try
            {
                TJoin jCP = new TJoin(TTipoJoin.Inner, "RH_AccionPersonal", "AC");
                jCP.Where(new TField("AC", "empresa"), OperadoresFiltros.Igual, new TField("CP", "empresa"));
                jCP.Where(new TField("AC", "empleado"), OperadoresFiltros.Igual, new TField("CP", "empleado"));
                jCP.Where(new TField("AC", "Numero"), OperadoresFiltros.Igual, new TField("CP", "Numero"));

                // pl_puestos is joined twice under different aliases, once for the previous job
                // and once for the new one. This is how one lookup table supplies two descriptions
                // in a single row. Both joins are inner, so a job id with no match in pl_puestos
                // removes the row.
                TJoin jPA = new TJoin(TTipoJoin.Inner, "pl_puestos", "PA");
                jPA.Where(new TField("PA", "id"), OperadoresFiltros.Igual, new TField("CP", "PuestoAnterior"));

                TJoin jPN = new TJoin(TTipoJoin.Inner, "pl_puestos", "PN");
                jPN.Where(new TField("PN", "id"), OperadoresFiltros.Igual, new TField("CP", "PuestoActual"));

                TQuery q = new TQuery(_Transaccion.Conexion);
                q.Selected(new TField("CP", "Empleado"));
                q.Selected(new TField("CP", "Numero"));
                // The third TField argument names the output column. Both selections read the same
                // column, Descripcion, so without these names they would collide; the code below
                // reads them back as PuestoAnterior and PuestoNuevo.
                q.Selected(new TField("PA", "Descripcion","PuestoAnterior"));
                q.Selected(new TField("PN", "Descripcion","PuestoNuevo"));
                q.Selected(new TField("AC", "Tipo"));
                q.Selected(new TField("AC", "Comentario"));
                q.Selected(new TField("AC", "Estado"));
                q.Selected(new TField("AC", "Fecha"));

                q.From(new TFrom("RH_CambioPuestos", "CP", true));
                q.From(jCP);
                q.From(jPA);
                q.From(jPN);

                q.Where(new TField("CP", "empleado"), OperadoresFiltros.Igual, new TValue(empleado_id));
                q.Where(new TField("CP", "empresa"), OperadoresFiltros.Igual, new TValue(empresa_id));
                q.Where(new TField("CP", "Numero"), OperadoresFiltros.Igual, new TValue(NumeroAccion));

                if (q.Open())
                {
                    if (q.RowCount > 0)
                    {
                        this.colsDetalle = new TRegDetalleAccion();
                        this.colsDetalle.Numero = Convert.ToInt32(q.Data.Rows[0]["Numero"]);
                        this.colsDetalle.Fecha = Convert.ToDateTime(q.Data.Rows[0]["Fecha"]).ToString("dd/MM/yyyy");
                        this.colsDetalle.Tipo = tipoAccion;
                        this.colsDetalle.Comentario = q.Data.Rows[0].Field<string>("Comentario");
                        // The same two columns are read twice. Field<string> stores null here when
                        // the value is DBNull, whereas Convert.ToString in the text lines below
                        // yields an empty string for DBNull.
                        this.colsDetalle.Puesto_Anterior = q.Data.Rows[0].Field<string>("PuestoAnterior");
                        this.colsDetalle.Puesto_Nuevo = q.Data.Rows[0].Field<string>("PuestoNuevo");
                        this.colsDetalle.Detalle1 = "Puesto Anterior: " + Convert.ToString(q.Data.Rows[0]["PuestoAnterior"]);
                        this.colsDetalle.Detalle2 = "Puesto Actual :" + Convert.ToString(q.Data.Rows[0]["PuestoNuevo"]);                        
                    }
                    else
                    {
                        this.colsDetalle = new TRegDetalleAccion();
                        // The wording of this message differs from the other readers ("por
                        // Mostrar"), so a caller that compares MsgError text has to allow for both
                        // forms.
                        this.colsDetalle.MsgError = "No hay datos por Mostrar";
                    }
                }
                else
                {
                    this.colsDetalle = new TRegDetalleAccion();
                    // Query failure: the record is reset and MsgError takes the provider's error
                    // text.
                    this.colsDetalle.MsgError = this.colsDetalle.MsgError = q.MSG_Error;
                }

            }
            catch (Exception ex)
            {
                // As in the other readers, any exception ends up as MsgError on a fresh record.
                this.colsDetalle = new TRegDetalleAccion();
                this.colsDetalle.MsgError = ex.Message;
            }
        }

        public void getDetalleTraslado(int empresa_id, int empleado_id, int NumeroAccion, string tipoAccion, string Version)
        {
            try
            {
                // Reads an employee transfer from RH_Traslado and builds two location paths,
                // origin and destination, each going from area down to office. The header join is
                // the same three-key inner join that the other readers use.
                TJoin jT = new TJoin(TTipoJoin.Inner, "RH_AccionPersonal", "AC");
                jT.Where(new TField("AC", "empresa"), OperadoresFiltros.Igual, new TField("T", "empresa"));
                jT.Where(new TField("AC", "empleado"), OperadoresFiltros.Igual, new TField("T", "empleado"));
                jT.Where(new TField("AC", "Numero"), OperadoresFiltros.Igual, new TField("T", "Numero"));

                // The origin location is resolved level by level. An area is matched by its id. A
                // department is matched by area and id, a section by area, department and id, and
                // an office by all four keys. Each level's id is unique only within its parent,
                // which is why the parent keys are repeated in each join.
                TJoin jAO = new TJoin(TTipoJoin.Inner, "pl_areas", "AO");
                jAO.Where(new TField("AO", "id"), OperadoresFiltros.Igual, new TField("T", "AreaOrigen"));

                TJoin jDO = new TJoin(TTipoJoin.Inner, "PL_Departamentos", "DO");
                jDO.Where(new TField("DO", "Area"), OperadoresFiltros.Igual, new TField("T", "AreaOrigen"));
                jDO.Where(new TField("DO", "id"), OperadoresFiltros.Igual, new TField("T", "DeptoOrigen"));

                TJoin jSO = new TJoin(TTipoJoin.Inner, "PL_Secciones", "SO");
                jSO.Where(new TField("SO", "Area"), OperadoresFiltros.Igual, new TField("T", "AreaOrigen"));
                jSO.Where(new TField("SO", "Depto"), OperadoresFiltros.Igual, new TField("T", "DeptoOrigen"));
                jSO.Where(new TField("SO", "id"), OperadoresFiltros.Igual, new TField("T", "SeccionOrigen"));

                TJoin jOO = new TJoin(TTipoJoin.Inner, "pl_oficinas", "OO");
                jOO.Where(new TField("OO", "Area"), OperadoresFiltros.Igual, new TField("T", "AreaOrigen"));
                jOO.Where(new TField("OO", "Depto"), OperadoresFiltros.Igual, new TField("T", "DeptoOrigen"));
                jOO.Where(new TField("OO", "Seccion"), OperadoresFiltros.Igual, new TField("T", "SeccionOrigen"));
                jOO.Where(new TField("OO", "id"), OperadoresFiltros.Igual, new TField("T", "OficinaOrigen"));


                // The destination joins mirror the origin ones, using the Destino columns and
                // separate aliases, so the same four lookup tables are each joined twice.
                TJoin jAD = new TJoin(TTipoJoin.Inner, "pl_areas", "AD");
                jAD.Where(new TField("AD", "id"), OperadoresFiltros.Igual, new TField("T", "AreaDestino"));

                TJoin jDD = new TJoin(TTipoJoin.Inner, "PL_Departamentos", "DD");
                jDD.Where(new TField("DD", "Area"), OperadoresFiltros.Igual, new TField("T", "AreaDestino"));
                jDD.Where(new TField("DD", "id"), OperadoresFiltros.Igual, new TField("T", "DeptoDestino"));

                TJoin jSD = new TJoin(TTipoJoin.Inner, "PL_Secciones", "SD");
                jSD.Where(new TField("SD", "Area"), OperadoresFiltros.Igual, new TField("T", "AreaDestino"));
                jSD.Where(new TField("SD", "Depto"), OperadoresFiltros.Igual, new TField("T", "DeptoDestino"));
                jSD.Where(new TField("SD", "id"), OperadoresFiltros.Igual, new TField("T", "SeccionDestino"));

                TJoin jOD = new TJoin(TTipoJoin.Inner, "pl_oficinas", "OD");
                jOD.Where(new TField("OD", "Area"), OperadoresFiltros.Igual, new TField("T", "AreaDestino"));
                jOD.Where(new TField("OD", "Depto"), OperadoresFiltros.Igual, new TField("T", "DeptoDestino"));
                jOD.Where(new TField("OD", "Seccion"), OperadoresFiltros.Igual, new TField("T", "SeccionDestino"));
                jOD.Where(new TField("OD", "id"), OperadoresFiltros.Igual, new TField("T", "OficinaDestino"));

                // Every join is inner. If any one of the eight location lookups finds no row, the
                // whole result is empty and the method reports "No hay datos que mostrar" instead
                // of a partial path.
                TQuery q = new TQuery(_Transaccion.Conexion);
                q.Selected(new TField("AC", "Empleado"));
                q.Selected(new TField("AC", "Numero"));
                q.Selected(new TField("AC", "Tipo"));
                q.Selected(new TField("AC", "Comentario"));
                q.Selected(new TField("AC", "Estado"));
                q.Selected(new TField("AC", "Fecha"));

                // Each description is renamed after its level and side, because all eight lookups
                // expose a column called Descripcion.
                q.Selected(new TField("AO", "Descripcion","AreaOrigen"));
                q.Selected(new TField("DO", "Descripcion", "DeptoOrigen"));
                q.Selected(new TField("SO", "Descripcion", "SeccionOrigen"));
                q.Selected(new TField("OO", "Descripcion", "OficinaOrigen"));

                q.Selected(new TField("AD", "Descripcion", "AreaDestino"));
                q.Selected(new TField("DD", "Descripcion", "DeptoDestino"));
                q.Selected(new TField("SD", "Descripcion", "SeccionDestino"));
                q.Selected(new TField("OD", "Descripcion", "OficinaDestino"));

                q.From(new TFrom("RH_Traslado", "T", true));
                q.From(jT);
                q.From(jAO);
                q.From(jDO);
                q.From(jSO);
                q.From(jOO);
                q.From(jAD);
                q.From(jDD);
                q.From(jSD);
                q.From(jOD);

                // Filtering on AC instead of T selects the same row, because the join already
                // requires equal empresa, empleado and Numero on both tables.
                q.Where(new TField("AC", "empleado"), OperadoresFiltros.Igual, new TValue(empleado_id));
                q.Where(new TField("AC", "empresa"), OperadoresFiltros.Igual, new TValue(empresa_id));
                q.Where(new TField("AC", "Numero"), OperadoresFiltros.Igual, new TValue(NumeroAccion));                

                if (q.Open())
                {
                    if (q.RowCount > 0)
                    {
                        this.colsDetalle = new TRegDetalleAccion();
                        this.colsDetalle.Numero = Convert.ToInt32(q.Data.Rows[0]["Numero"]);
                        this.colsDetalle.Fecha = Convert.ToDateTime(q.Data.Rows[0]["Fecha"]).ToString("dd/MM/yyyy");
                        this.colsDetalle.Tipo = tipoAccion;
                        this.colsDetalle.Comentario = q.Data.Rows[0].Field<string>("Comentario");

                        // Joins the four origin names with "-", for example area, department,
                        // section and office names become "Ubicación Inicial: A-B-C-D". A DBNull
                        // name becomes an empty segment, such as "A--C-D", because
                        // Convert.ToString returns an empty string for DBNull.
                        this.colsDetalle.Detalle1 = "Ubicación Inicial: " + Convert.ToString(q.Data.Rows[0]["AreaOrigen"]) + "-" + Convert.ToString(q.Data.Rows[0]["DeptoOrigen"]) + "-" + Convert.ToString(q.Data.Rows[0]["SeccionOrigen"]) + "-" 
                            + Convert.ToString(q.Data.Rows[0]["OficinaOrigen"]);

                        // The destination path is built the same way, under the label "Ubicación
                        // Final :".
                        this.colsDetalle.Detalle2 = "Ubicación Final :" + Convert.ToString(q.Data.Rows[0]["AreaDestino"]) + "-" + Convert.ToString(q.Data.Rows[0]["DeptoDestino"]) + "-" + Convert.ToString(q.Data.Rows[0]["SeccionDestino"]) + "-" 
                            + Convert.ToString(q.Data.Rows[0]["OficinaDestino"]);
                    }
                    else
                    {
                        this.colsDetalle = new TRegDetalleAccion();
                        this.colsDetalle.MsgError = "No hay datos que mostrar";
                    }

                }
                else
                {
                    this.colsDetalle = new TRegDetalleAccion();
                    this.colsDetalle.MsgError = q.MSG_Error;
                }
            }
            catch (Exception ex)
            {
                // A failed date conversion or any other exception is reported through MsgError.
                this.colsDetalle = new TRegDetalleAccion();
                this.colsDetalle.MsgError = ex.Message;
            }
        }

        /// <summary>
        /// Reads a vacation action. Version chooses the source: "V" reads rh_vacaciones joined to
        /// the personnel header, and "N" reads RH_AccionPeriodicoEncabezado alone. Any other value
        /// runs no query and leaves colsDetalle exactly as the previous call left it.
        /// </summary>
        public void getDetalleVacaciones(int empresa_id, int empleado_id, int NumeroAccion, string tipoAccion, string Version)
        {
            try
            {
                // The comparison is ordinal and case-sensitive, so "v" matches neither branch.
                if (Version == "V")
                {
                    TJoin jV = new TJoin(TTipoJoin.Inner, "RH_AccionPersonal", "AC");
                    jV.Where(new TField("AC", "empresa"), OperadoresFiltros.Igual, new TField("V", "empresa"));
                    jV.Where(new TField("AC", "empleado"), OperadoresFiltros.Igual, new TField("V", "empleado"));
                    jV.Where(new TField("AC", "Numero"), OperadoresFiltros.Igual, new TField("V", "Numero"));

                    TQuery q = new TQuery(_Transaccion.Conexion);
                    q.Selected(new TField("V","Empleado"));
                    q.Selected(new TField("V", "Numero"));
                    q.Selected(new TField("AC", "Tipo"));
                    q.Selected(new TField("AC", "Comentario"));
                    q.Selected(new TField("AC", "Estado"));
                    q.Selected(new TField("AC", "Fecha"));
                    q.Selected(new TField("V", "Desde"));
                    q.Selected(new TField("V", "Hasta"));
                    q.Selected(new TField("V", "CantDias"));
                    q.Selected(new TField("V", "CantPendiente"));
                    // The flag from the general parameters table decides below whether the
                    // pending-day count is shown.
                    q.Selected(new TField("G", "Muestra_DiasVacaciones"));

                    // pl_parametrosgenerales is added as a source with no join condition; only the
                    // first result row is read. The other two sources are the vacation row and its
                    // header.
                    q.From(new TFrom("pl_parametrosgenerales", "G", true));
                    q.From(new TFrom("rh_vacaciones", "V", true));
                    q.From(jV);

                    q.Where(new TField("V", "empleado"), OperadoresFiltros.Igual, new TValue(empleado_id));
                    q.Where(new TField("V", "empresa"), OperadoresFiltros.Igual, new TValue(empresa_id));
                    q.Where(new TField("V", "Numero"), OperadoresFiltros.Igual, new TValue(NumeroAccion));

                    if (q.Open())
                    {
                        if (q.RowCount > 0)
                        {
                            this.colsDetalle = new TRegDetalleAccion();
                            this.colsDetalle.Numero = Convert.ToInt32(q.Data.Rows[0]["Numero"]);
                            this.colsDetalle.Fecha = Convert.ToDateTime(q.Data.Rows[0]["Fecha"]).ToString("dd/MM/yyyy");
                            this.colsDetalle.Tipo = tipoAccion;
                            this.colsDetalle.Comentario = q.Data.Rows[0].Field<string>("Comentario");
                            // Detalle1 starts directly with the start date and only labels the end
                            // date, giving text of the form "<start>  Hasta: <end>".
                            this.colsDetalle.Detalle1 = Convert.ToDateTime(q.Data.Rows[0]["Desde"]).ToString("dd/MM/yyyy") + "  "+ "Hasta: " + Convert.ToDateTime(q.Data.Rows[0]["Hasta"]).ToString("dd/MM/yyyy");
                            // A direct (bool) unbox throws InvalidCastException when the flag is
                            // DBNull or has another stored type, and the catch block then reports
                            // that message.
                            if ((bool)q.Data.Rows[0]["Muestra_DiasVacaciones"])
                            {
                                // The (decimal) casts are unboxing operations, so they succeed
                                // only if the provider returns the columns as decimal. The "0.00"
                                // pattern has no grouping, so 12.5 prints as "12.50". With the
                                // flag set, the pending days are appended after the days taken.
                                this.colsDetalle.Detalle2 = "Días :" + string.Format("{0:0.00}", (decimal)q.Data.Rows[0]["CantDias"]) + "  Pendientes: " + string.Format("{0:0.00}", (decimal)q.Data.Rows[0]["CantPendiente"]);
                            }
                            else
                            {
                                // With the flag off, only the days taken are shown.
                                this.colsDetalle.Detalle2 = "Días :" + string.Format("{0:0.00}", (decimal)q.Data.Rows[0]["CantDias"]);
                            }
                        }
                        else
                        {
                            this.colsDetalle = new TRegDetalleAccion();
                            this.colsDetalle.MsgError = "No hay datos que mostrar";
                        }

                    }
                    else
                    {
                        this.colsDetalle = new TRegDetalleAccion();
                        this.colsDetalle.MsgError = q.MSG_Error;
                    }
                }                
                else if (Version == "N")
                {                    
                    // In the "N" version the header table itself holds the dates and the day
                    // counts, so no join to RH_AccionPersonal is made. DiasAAplicar and DiasSaldo
                    // take the place of CantDias and CantPendiente.
                    TQuery q = new TQuery(_Transaccion.Conexion);
                    q.Selected(new TField("E", "Empleado"));
                    q.Selected(new TField("E", "Numero"));
                    q.Selected(new TField("E", "TipoAccion"));
                    q.Selected(new TField("E", "Comentario"));
                    q.Selected(new TField("E", "Estado"));
                    q.Selected(new TField("E", "Fecha"));
                    q.Selected(new TField("E", "Desde"));
                    q.Selected(new TField("E", "Hasta"));
                    q.Selected(new TField("E", "DiasAAplicar"));
                    q.Selected(new TField("E", "DiasSaldo"));
                    q.Selected(new TField("G", "Muestra_DiasVacaciones"));

                    q.From(new TFrom("pl_parametrosgenerales", "G", true));
                    q.From(new TFrom("RH_AccionPeriodicoEncabezado","E",true));

                    q.Where(new TField("E", "empleado"), OperadoresFiltros.Igual, new TValue(empleado_id));
                    q.Where(new TField("E", "empresa"), OperadoresFiltros.Igual, new TValue(empresa_id));
                    q.Where(new TField("E", "Numero"), OperadoresFiltros.Igual, new TValue(NumeroAccion));

                    if (q.Open())
                    {
                        if (q.RowCount > 0)
                        {
                            this.colsDetalle = new TRegDetalleAccion();
                            this.colsDetalle.Numero = Convert.ToInt32(q.Data.Rows[0]["Numero"]);
                            this.colsDetalle.Fecha = Convert.ToDateTime(q.Data.Rows[0]["Fecha"]).ToString("dd/MM/yyyy");
                            this.colsDetalle.Tipo = tipoAccion;
                            this.colsDetalle.Comentario = q.Data.Rows[0].Field<string>("Comentario");
                            this.colsDetalle.Detalle1 = Convert.ToDateTime(q.Data.Rows[0]["Desde"]).ToString("dd/MM/yyyy") + "  " + "Hasta: " + Convert.ToDateTime(q.Data.Rows[0]["Hasta"]).ToString("dd/MM/yyyy");
                            // The same display rule as in the "V" branch, driven by the same
                            // parameter flag.
                            if ((bool)q.Data.Rows[0]["Muestra_DiasVacaciones"])
                            {
                                this.colsDetalle.Detalle2 = "Días :" + string.Format("{0:0.00}", (decimal)q.Data.Rows[0]["DiasAAplicar"]) + "  Pendientes: " + string.Format("{0:0.00}", (decimal)q.Data.Rows[0]["DiasSaldo"]);
                            }
                            else
                            {
                                this.colsDetalle.Detalle2 = "Días :" + string.Format("{0:0.00}", (decimal)q.Data.Rows[0]["DiasAAplicar"]);
                            }
                        }
                        else
                        {
                            this.colsDetalle = new TRegDetalleAccion();
                            this.colsDetalle.MsgError = "No hay datos que mostrar";
                        }

                    }
                    else
                    {                        
                        this.colsDetalle = new TRegDetalleAccion();
                        this.colsDetalle.MsgError = q.MSG_Error;
                    }
                }                
            }
            catch (Exception ex)
            {
                // Exceptions from either branch end up here.
                this.colsDetalle = new TRegDetalleAccion();
                this.colsDetalle.MsgError = ex.Message;
            }
        }

        public void getDetalleCambioCategoria(int empresa_id, int empleado_id, int NumeroAccion, string tipoAccion, string Version)
        {
            // Reads a category change. Only Version "V" is handled. For any other value no query
            // runs, nothing is assigned and colsDetalle keeps its earlier content.
            try
            {
                if (Version == "V")
                {

                    TJoin jPC = new TJoin(TTipoJoin.Inner, "RH_AccionPersonal", "AC");
                    jPC.Where(new TField("AC", "empresa"), OperadoresFiltros.Igual, new TField("CA", "empresa"));
                    jPC.Where(new TField("AC", "empleado"), OperadoresFiltros.Igual, new TField("CA", "empleado"));
                    jPC.Where(new TField("AC", "Numero"), OperadoresFiltros.Igual, new TField("CA", "Numero"));

                    // pl_categoria is joined twice, under CO for the source category and under CD
                    // for the target category. Each join matches on Id, and each description is
                    // renamed on selection so that the two can be told apart.
                    TJoin jPL = new TJoin(TTipoJoin.Inner, "pl_categoria", "CO");
                    jPL.Where(new TField("CO", "Id"), OperadoresFiltros.Igual, new TField("CA", "CategoriaOrigen"));

                    TJoin jN = new TJoin(TTipoJoin.Inner, "pl_categoria", "CD");
                    jN.Where(new TField("CD", "Id"), OperadoresFiltros.Igual, new TField("CA", "CategoriaDestino"));

                    TQuery q = new TQuery(_Transaccion.Conexion);
                    q.Selected(new TField("AC", "Empleado"));
                    q.Selected(new TField("AC", "Numero"));
                    q.Selected(new TField("AC", "Tipo"));
                    q.Selected(new TField("AC", "Comentario"));
                    q.Selected(new TField("AC", "Estado"));
                    q.Selected(new TField("AC", "Fecha"));
                    q.Selected(new TField("CO", "Descripcion","CategoriaAnterior"));
                    q.Selected(new TField("CD", "Descripcion","CategoriaDestino"));

                    q.From(new TFrom("RH_categoriasap", "CA", true));
                    q.From(jPC);
                    q.From(jPL);
                    q.From(jN);

                    q.Where(new TField("CA", "empleado"), OperadoresFiltros.Igual, new TValue(empleado_id));
                    q.Where(new TField("CA", "empresa"), OperadoresFiltros.Igual, new TValue(empresa_id));
                    q.Where(new TField("CA", "Numero"), OperadoresFiltros.Igual, new TValue(NumeroAccion));

                    if (q.Open())
                    {
                        if (q.RowCount > 0)
                        {
                            this.colsDetalle = new TRegDetalleAccion();
                            this.colsDetalle.Numero = Convert.ToInt32(q.Data.Rows[0]["Numero"]);
                            this.colsDetalle.Fecha = Convert.ToDateTime(q.Data.Rows[0]["Fecha"]).ToString("dd/MM/yyyy");
                            this.colsDetalle.Tipo = tipoAccion;
                            this.colsDetalle.Comentario = q.Data.Rows[0].Field<string>("Comentario");
                            // Convert.ToString turns a missing description into an empty string,
                            // so the label still prints.
                            this.colsDetalle.Detalle1 = "Categoría Anterior: " + Convert.ToString(q.Data.Rows[0]["CategoriaAnterior"]);
                            this.colsDetalle.Detalle2 = "Categoría Destino: " + Convert.ToString(q.Data.Rows[0]["CategoriaDestino"]);
                        }
                        else
                        {
                            this.colsDetalle = new TRegDetalleAccion();
                            this.colsDetalle.MsgError = "No hay datos que mostrar";
                        }

                    }
                    else
                    {
                        this.colsDetalle = new TRegDetalleAccion();
                        this.colsDetalle.MsgError = q.MSG_Error;
                    }
                }
            }
            catch (Exception ex)
            {
                this.colsDetalle = new TRegDetalleAccion();
                this.colsDetalle.MsgError = ex.Message;
            }
        }

        public void getDetallePermiso(int empresa_id, int empleado_id, int NumeroAccion, string tipoAccion, string Version)
        {
            // Reads a leave or permit. Version "V" uses rh_permisos with its header, and "N" uses
            // the periodic action header. Any other Version leaves colsDetalle untouched.
            try
            {
                if (Version == "V")
                {
                    TJoin jP = new TJoin(TTipoJoin.Inner, "RH_AccionPersonal", "AC");
                    jP.Where(new TField("AC", "empresa"), OperadoresFiltros.Igual, new TField("P", "empresa"));
                    jP.Where(new TField("AC", "empleado"), OperadoresFiltros.Igual, new TField("P", "empleado"));
                    jP.Where(new TField("AC", "Numero"), OperadoresFiltros.Igual, new TField("P", "Numero"));

                    TQuery q = new TQuery(_Transaccion.Conexion);
                    q.Selected(new TField("AC", "Empleado"));
                    q.Selected(new TField("AC", "Numero"));
                    q.Selected(new TField("AC", "Tipo"));
                    q.Selected(new TField("AC", "Comentario"));
                    q.Selected(new TField("AC", "Estado"));
                    q.Selected(new TField("AC", "Fecha"));
                    q.Selected(new TField("P", "DiasAAplicar"));
                    q.Selected(new TField("P", "Desde"));
                    q.Selected(new TField("P", "Hasta"));
                    // The permit's own type column is renamed to TipoPermiso because the header's
                    // Tipo column is selected too, and both would otherwise share one name.
                    q.Selected(new TField("P", "Tipo","TipoPermiso"));


                    q.From(new TFrom("rh_permisos", "P", true));
                    q.From(jP);

                    q.Where(new TField("AC", "empleado"), OperadoresFiltros.Igual, new TValue(empleado_id));
                    q.Where(new TField("AC", "empresa"), OperadoresFiltros.Igual, new TValue(empresa_id));
                    q.Where(new TField("AC", "Numero"), OperadoresFiltros.Igual, new TValue(NumeroAccion));

                    if (q.Open())
                    {
                        if (q.RowCount > 0)
                        {
                            this.colsDetalle = new TRegDetalleAccion();
                            this.colsDetalle.Numero = Convert.ToInt32(q.Data.Rows[0]["Numero"]);
                            this.colsDetalle.Fecha = Convert.ToDateTime(q.Data.Rows[0]["Fecha"]).ToString("dd/MM/yyyy");
                            this.colsDetalle.Tipo = tipoAccion;
                            this.colsDetalle.Comentario = q.Data.Rows[0].Field<string>("Comentario");
                            this.colsDetalle.Detalle1 = "Desde: " + Convert.ToDateTime(q.Data.Rows[0]["Desde"]).ToString("dd/MM/yyyy") + " -  Hasta: " + Convert.ToDateTime(q.Data.Rows[0]["Hasta"]).ToString("dd/MM/yyyy");
                            // Example output: "Días :2.00  Tipo: X", where X is the stored permit
                            // type code, not a description.
                            this.colsDetalle.Detalle2 = "Días :" + string.Format("{0:0.00}", (decimal)q.Data.Rows[0]["DiasAAplicar"]) + "  Tipo: " + Convert.ToString(q.Data.Rows[0]["TipoPermiso"]);
                        }
                        else
                        {
                            this.colsDetalle = new TRegDetalleAccion();
                            this.colsDetalle.MsgError = "No hay datos que mostrar";
                        }

                    }
                    else
                    {
                        this.colsDetalle = new TRegDetalleAccion();
                        this.colsDetalle.MsgError = q.MSG_Error;
                    }
                }                
                else if (Version == "N")
                {
                    // The "N" branch selects both Tipo and TipoAccion from the header. The text
                    // line below shows Tipo.
                    TQuery q = new TQuery(_Transaccion.Conexion);
                    q.Selected(new TField("E", "Empleado"));
                    q.Selected(new TField("E", "Numero"));
                    q.Selected(new TField("E", "Tipo"));
                    q.Selected(new TField("E", "Comentario"));
                    q.Selected(new TField("E", "Estado"));
                    q.Selected(new TField("E", "Fecha"));
                    q.Selected(new TField("E", "DiasAAplicar"));
                    q.Selected(new TField("E", "Desde"));
                    q.Selected(new TField("E", "Hasta"));
                    q.Selected(new TField("E", "TipoAccion"));                   

                    q.From(new TFrom("RH_AccionPeriodicoEncabezado","E",true));

                    q.Where(new TField("E", "empleado"), OperadoresFiltros.Igual, new TValue(empleado_id));
                    q.Where(new TField("E", "empresa"), OperadoresFiltros.Igual, new TValue(empresa_id));
                    q.Where(new TField("E", "Numero"), OperadoresFiltros.Igual, new TValue(NumeroAccion));

                    if (q.Open())
                    {
                        if (q.RowCount > 0)
                        {
                            this.colsDetalle = new TRegDetalleAccion();
                            this.colsDetalle.Numero = Convert.ToInt32(q.Data.Rows[0]["Numero"]);
                            this.colsDetalle.Fecha = Convert.ToDateTime(q.Data.Rows[0]["Fecha"]).ToString("dd/MM/yyyy");
                            this.colsDetalle.Tipo = tipoAccion;
                            this.colsDetalle.Comentario = q.Data.Rows[0].Field<string>("Comentario");
                            this.colsDetalle.Detalle1 = "Desde: " + Convert.ToDateTime(q.Data.Rows[0]["Desde"]).ToString("dd/MM/yyyy") + " -  Hasta: " + Convert.ToDateTime(q.Data.Rows[0]["Hasta"]).ToString("dd/MM/yyyy");
                            // Here the type comes from the header's own Tipo column, because the
                            // "N" branch has no permit table.
                            this.colsDetalle.Detalle2 = "Días :" + string.Format("{0:0.00}", (decimal)q.Data.Rows[0]["DiasAAplicar"]) + "  Tipo: " + Convert.ToString(q.Data.Rows[0]["Tipo"]);
                        }
                        else
                        {
                            this.colsDetalle = new TRegDetalleAccion();
                            this.colsDetalle.MsgError = "No hay datos que mostrar";
                        }

                    }
                    else
                    {
                        
                        this.colsDetalle = new TRegDetalleAccion();
                        this.colsDetalle.MsgError = q.MSG_Error;
                    }
                }
                
            }
            catch (Exception ex)
            {
                this.colsDetalle = new TRegDetalleAccion();
                this.colsDetalle.MsgError = ex.Message;
            }
        }
        
        /// <summary>
        /// Lists every permit for a company that has the given status and type and whose date range
        /// matches the month and year, with one record per row in colsList. There is no try/catch
        /// here, so conversion or query exceptions reach the caller. The method returns true only
        /// when at least one row was found.
        /// </summary>
        public bool getDetallePermisoPorAnioyMes(int empresa_id, char Estado, string Tipo, int Mes, int Anio)
        {            
            // A left join keeps permits that have no header row; for those, Comentario is DBNull
            // and is stored as null.
            TJoin jAP = new TJoin(TTipoJoin.Left, "RH_AccionPersonal", "AC");
            jAP.Where(new TField("AC", "empresa"), OperadoresFiltros.Igual, new TField("P", "empresa"));
            jAP.Where(new TField("AC", "empleado"), OperadoresFiltros.Igual, new TField("P", "empleado"));
            jAP.Where(new TField("AC", "Numero"), OperadoresFiltros.Igual, new TField("P", "Numero"));

            TQuery q = new TQuery(_Transaccion.Conexion);
            q.Selected(new TField("P", "Empleado"));
            q.Selected(new TField("P", "Numero"));
            q.Selected(new TField("P", "DiasAAplicar"));
            q.Selected(new TField("P", "Desde"));
            q.Selected(new TField("P", "Hasta"));
            q.Selected(new TField("P","Tipo","Tipo"));
            q.Selected(new TField("AC", "Comentario"));

            q.From(new TFrom("RH_Permisos", "P", true));
            q.From(jAP);
            q.Where(new TField("P", "empresa"), OperadoresFiltros.Igual, new TValue(empresa_id));
            // The status is passed as a one-character string, because the column is compared as
            // text.
            q.Where(new TField("P", "Estado"), OperadoresFiltros.Igual, new TValue(Estado.ToString()));
            q.Where(new TField("P", "Tipo"), OperadoresFiltros.Igual, new TValue(Tipo));
            // The field name is a raw SQL Server DATEPART expression with an empty alias, so the
            // text goes into the query as it is written. Mes must lie between the start month and
            // the end month, and Anio between the start year and the end year, each compared on
            // its own. For example, Mes 3 matches a permit running from month 2 to month 4 within
            // a single year.
            q.Where(new TValue(Mes), OperadoresFiltros.MayorOIgual, new TField("","datepart(month,P.Desde)"));
            q.Where(new TValue(Mes), OperadoresFiltros.MenorOIgual, new TField("","datepart(month,P.Hasta)"));
            q.Where(new TValue(Anio), OperadoresFiltros.MayorOIgual, new TField("","datepart(year,P.Desde)"));
            q.Where(new TValue(Anio), OperadoresFiltros.MenorOIgual, new TField("","datepart(year,P.Hasta)"));

            if (q.Open())
            {
                if (q.RowCount > 0)
                {                    
                    // Each row gets its own record. colsDetalle is reassigned every time and ends
                    // up holding the last row.
                    foreach (DataRow row in q.Data.Rows)
                    {
                        colsDetalle = new TRegDetalleAccion();
                        colsDetalle.Empleado = Convert.ToInt32(row["Empleado"]);
                        colsDetalle.DiasAplicar = Convert.ToDecimal(row["DiasAAplicar"]);
                        colsDetalle.Numero = Convert.ToInt32(row["Numero"]);
                        colsDetalle.Desde = Convert.ToDateTime(row["Desde"]).ToString("dd/MM/yyyy");
                        colsDetalle.Hasta = Convert.ToDateTime(row["Hasta"]).ToString("dd/MM/yyyy");
                        // The alias above keeps the column name Tipo; Field<string> requires it to
                        // be a string column and yields null for DBNull.
                        colsDetalle.Tipo = row.Field<string>("Tipo");
                        colsDetalle.Comentario = row.Field<string>("Comentario");
                        colsList.Add(colsDetalle);
                    }                    
                    // true tells the caller that colsList received real rows, as opposed to the
                    // single error record appended on the other paths.
                    return true;
                }
                else
                {
                    // No matches still adds one entry to colsList, carrying only MsgError, so a
                    // caller must rely on the false result instead of the list count.
                    colsDetalle = new TRegDetalleAccion();
                    colsDetalle.MsgError = "No hay datos que mostrar";
                    colsList.Add(colsDetalle);
                    return false;
                }

            }
            else
            {
                // Query failure: the provider's message goes into one appended record, and false
                // is returned.
                colsDetalle = new TRegDetalleAccion();
                colsDetalle.MsgError = q.MSG_Error;
                colsList.Add(colsDetalle);
                return false;
            }
        }

        public void getDetalleIncapacidad(int empresa_id, int empleado_id, int NumeroAccion, string tipoAccion, string Version)
        {
            // Reads a sick-leave action. "V" uses RH_Incapacidad with its header, and "N" uses the
            // periodic header. Both versions resolve the leave type to its description through
            // RH_TipoIncapacidad, so an unknown type id yields no row.
            try
            {
                if (Version == "V")
                {
                    TJoin jI = new TJoin(TTipoJoin.Inner, "RH_AccionPersonal", "AC");
                    jI.Where(new TField("AC", "empresa"), OperadoresFiltros.Igual, new TField("I", "empresa"));
                    jI.Where(new TField("AC", "empleado"), OperadoresFiltros.Igual, new TField("I", "empleado"));
                    jI.Where(new TField("AC", "Numero"), OperadoresFiltros.Igual, new TField("I", "Numero"));

                    // An inner join on the type id; the description is selected as
                    // TipoIncapacidad.
                    TJoin jTI = new TJoin(TTipoJoin.Inner, "RH_TipoIncapacidad", "TI");
                    jTI.Where(new TField("TI", "Id"), OperadoresFiltros.Igual, new TField("I", "Tipo"));


                    TQuery q = new TQuery(_Transaccion.Conexion);
                    q.Selected(new TField("AC", "Empleado"));
                    q.Selected(new TField("AC", "Numero"));
                    q.Selected(new TField("AC", "Tipo"));
                    q.Selected(new TField("AC", "Comentario"));
                    q.Selected(new TField("AC", "Estado"));
                    q.Selected(new TField("AC", "Fecha"));
                    q.Selected(new TField("I", "DiasAAplicar"));
                    q.Selected(new TField("I", "Desde"));
                    q.Selected(new TField("I", "Hasta"));
                    q.Selected(new TField("TI", "Descripcion","TipoIncapacidad"));

                    q.From(new TFrom("RH_Incapacidad", "I", true));
                    q.From(jI);
                    q.From(jTI);

                    q.Where(new TField("I", "empleado"), OperadoresFiltros.Igual, new TValue(empleado_id));
                    q.Where(new TField("I", "empresa"), OperadoresFiltros.Igual, new TValue(empresa_id));
                    q.Where(new TField("I", "Numero"), OperadoresFiltros.Igual, new TValue(NumeroAccion));

                    if (q.Open())
                    {
                        if (q.RowCount > 0)
                        {
                            this.colsDetalle = new TRegDetalleAccion();
                            this.colsDetalle.Numero = Convert.ToInt32(q.Data.Rows[0]["Numero"]);
                            this.colsDetalle.Fecha = Convert.ToDateTime(q.Data.Rows[0]["Fecha"]).ToString("dd/MM/yyyy");
                            this.colsDetalle.Tipo = tipoAccion;
                            this.colsDetalle.Comentario = q.Data.Rows[0].Field<string>("Comentario");
                            this.colsDetalle.Detalle1 = "Desde: " + Convert.ToDateTime(q.Data.Rows[0]["Desde"]).ToString("dd/MM/yyyy") + " -  Hasta: " + Convert.ToDateTime(q.Data.Rows[0]["Hasta"]).ToString("dd/MM/yyyy");
                            this.colsDetalle.Detalle2 = "Días :" + string.Format("{0:0.00}",(decimal)q.Data.Rows[0]["DiasAAplicar"]) + "  Tipo: " + Convert.ToString(q.Data.Rows[0]["TipoIncapacidad"]);
                        }
                        else
                        {
                            this.colsDetalle = new TRegDetalleAccion();
                            this.colsDetalle.MsgError = "No hay datos que mostrar";
                        }

                    }
                    else
                    {
                        this.colsDetalle = new TRegDetalleAccion();
                        this.colsDetalle.MsgError = q.MSG_Error;
                    }
                }
                else if (Version == "N")
                {
                    // In the "N" branch the type id sits on the header itself, so the lookup joins
                    // to E.Tipo.
                    TJoin jI = new TJoin(TTipoJoin.Inner,"RH_TipoIncapacidad","TI");
                    jI.Where(new TField("TI", "Id"), OperadoresFiltros.Igual, new TField("E", "Tipo"));                   
                    

                    TQuery q = new TQuery(_Transaccion.Conexion);
                    q.Selected(new TField("E", "Empleado"));
                    q.Selected(new TField("E", "Numero"));
                    q.Selected(new TField("E", "Tipo"));
                    q.Selected(new TField("E", "Comentario"));
                    q.Selected(new TField("E", "Estado"));
                    q.Selected(new TField("E", "Fecha"));
                    q.Selected(new TField("E", "DiasAAplicar"));
                    q.Selected(new TField("E", "Desde"));
                    q.Selected(new TField("E", "Hasta"));
                    q.Selected(new TField("E", "TipoAccion"));
                    q.Selected(new TField("TI","Descripcion","TipoIncapacidad"));

                    q.From(new TFrom("RH_AccionPeriodicoEncabezado", "E", true));
                    q.From(jI);

                    q.Where(new TField("E", "empleado"), OperadoresFiltros.Igual, new TValue(empleado_id));
                    q.Where(new TField("E", "empresa"), OperadoresFiltros.Igual, new TValue(empresa_id));
                    q.Where(new TField("E", "Numero"), OperadoresFiltros.Igual, new TValue(NumeroAccion));

                    if (q.Open())
                    {
                        if (q.RowCount > 0)
                        {
                            this.colsDetalle = new TRegDetalleAccion();
                            this.colsDetalle.Numero = Convert.ToInt32(q.Data.Rows[0]["Numero"]);
                            this.colsDetalle.Fecha = Convert.ToDateTime(q.Data.Rows[0]["Fecha"]).ToString("dd/MM/yyyy");
                            this.colsDetalle.Tipo = tipoAccion;
                            this.colsDetalle.Comentario = q.Data.Rows[0].Field<string>("Comentario");
                            this.colsDetalle.Detalle1 = "Desde: " + Convert.ToDateTime(q.Data.Rows[0]["Desde"]).ToString("dd/MM/yyyy") + " -  Hasta: " + Convert.ToDateTime(q.Data.Rows[0]["Hasta"]).ToString("dd/MM/yyyy");
                            // The same text layout as the "V" branch, so callers see one format
                            // whichever source was used.
                            this.colsDetalle.Detalle2 = "Días :" + string.Format("{0:0.00}", (decimal)q.Data.Rows[0]["DiasAAplicar"]) + "  Tipo: " + Convert.ToString(q.Data.Rows[0]["TipoIncapacidad"]);
                        }
                        else
                        {
                            this.colsDetalle = new TRegDetalleAccion();
                            this.colsDetalle.MsgError = "No hay datos que mostrar";
                        }

                    }
                    else
                    {
                        
                        this.colsDetalle = new TRegDetalleAccion();
                        this.colsDetalle.MsgError = q.MSG_Error;
                    }
                }
            }
            catch (Exception ex)
            {
                this.colsDetalle = new TRegDetalleAccion();
                this.colsDetalle.MsgError = ex.Message;
            }
        }

        /// <summary>
        /// Lists a company's sick leaves whose period detail covers the given month and year,
        /// appending one record per row to colsList. It has no try/catch, so exceptions reach the
        /// caller. It returns true only when rows were found.
        /// </summary>
        public bool getIncapacidadPorAnioyMes(int empresa_id, int Anio, int Mes)
        {
            // Each incapacity is linked to its detail row through idDetalleAP. Details with status
            // "N" are excluded inside the join condition.
            TJoin jD = new TJoin(TTipoJoin.Left, "RH_AccionPeriodicoDetalle", "A");
            jD.Where(new TField("A", "empresa"), OperadoresFiltros.Igual, new TField("I", "empresa"));
            jD.Where(new TField("A", "empleado"), OperadoresFiltros.Igual, new TField("I", "empleado"));
            jD.Where(new TField("A", "idDetalle"), OperadoresFiltros.Igual, new TField("I", "idDetalleAP"));
            jD.Where(new TField("A", "Estado"), OperadoresFiltros.Diferente, new TValue("N"));

            TQuery q = new TQuery(_Transaccion.Conexion);
            q.Selected(new TField("I", "Empresa"));
            q.Selected(new TField("I", "Empleado"));
            q.Selected(new TField("I", "Numero"));
            q.Selected(new TField("I", "Tipo"));
            q.Selected(new TField("I", "DiasAAplicar"));
            q.Selected(new TField("I", "Desde"));
            q.Selected(new TField("I", "Hasta"));
            q.Selected(new TField("I", "DiasAplicados"));
            q.Selected(new TField("I", "Motivo"));
            q.Selected(new TField("I", "Estado"));

            q.From(new TFrom("RH_Incapacidad", "I", true));
            q.From(jD);

            q.Where(new TField("I", "empresa"), OperadoresFiltros.Igual, new TValue(empresa_id));            
            // The month and year tests use the detail's dates (A.Desde and A.Hasta), not the
            // incapacity's own dates. When no detail row matches, those dates are NULL, the
            // comparisons are not true, and the incapacity is left out. The rule is the same as
            // for permits: Mes between the two months and Anio between the two years.
            q.Where(new TValue(Mes), OperadoresFiltros.MayorOIgual, new TField("", "datepart(month,A.Desde)"));
            q.Where(new TValue(Mes), OperadoresFiltros.MenorOIgual, new TField("", "datepart(month,A.Hasta)"));
            q.Where(new TValue(Anio), OperadoresFiltros.MayorOIgual, new TField("", "datepart(year,A.Desde)"));
            q.Where(new TValue(Anio), OperadoresFiltros.MenorOIgual, new TField("", "datepart(year,A.Hasta)"));

            if (q.Open())
            {
                if (q.RowCount > 0)
                {
                    foreach (DataRow row in q.Data.Rows)
                    {
                        colsDetalle = new TRegDetalleAccion();
                        colsDetalle.Empleado = Convert.ToInt32(row["Empleado"]);
                        colsDetalle.Numero = Convert.ToInt32(row["Numero"]);
                        // Field<int> requires the column to be an int and throws on DBNull; the
                        // number is stored as text in Tipo.
                        colsDetalle.Tipo = row.Field<int>("Tipo").ToString();
                        colsDetalle.Desde = Convert.ToDateTime(row["Desde"]).ToString("dd/MM/yyyy");
                        colsDetalle.Hasta = Convert.ToDateTime(row["Hasta"]).ToString("dd/MM/yyyy");
                        colsDetalle.DiasAplicar = Convert.ToDecimal(row["DiasAAplicar"]);
                        // Convert.ToDecimal throws on DBNull, so a row without DiasAplicados
                        // aborts the whole call with an exception.
                        colsDetalle.DiasAplicados = Convert.ToDecimal(row["DiasAplicados"]);
                        colsDetalle.Motivo = row.Field<string>("Motivo");
                        colsDetalle.Estado = row.Field<string>("Estado");
                        colsList.Add(colsDetalle);
                    }
                    // The result matches the permit listing: true only with real rows.
                    return true;
                }
                else
                {
                    colsDetalle = new TRegDetalleAccion();
                    colsDetalle.MsgError = "No hay datos que mostrar";
                    colsList.Add(colsDetalle);
                    return false;
                }

            }
            else
            {
                colsDetalle = new TRegDetalleAccion();
                colsDetalle.MsgError = q.MSG_Error;
                colsList.Add(colsDetalle);
                return false;
            }
        }

        public void getDetalleAmonestacion(int empresa_id, int empleado_id, int NumeroAccion, string tipoAccion, string Version)
        {
            // Reads a warning action from the header table alone, with no detail table and no
            // joins. Both summary lines are set to empty strings.
            try
            {
                TQuery q = new TQuery(_Transaccion.Conexion);
                q.Selected(new TField("AP", "Empleado"));
                q.Selected(new TField("AP", "Numero"));
                q.Selected(new TField("AP", "Tipo"));
                q.Selected(new TField("AP", "Comentario"));
                q.Selected(new TField("AP", "Estado"));
                q.Selected(new TField("AP", "Fecha"));

                q.From(new TFrom("RH_AccionPersonal", "AP", true));

                q.Where(new TField("AP", "empleado"), OperadoresFiltros.Igual, new TValue(empleado_id));
                q.Where(new TField("AP", "empresa"), OperadoresFiltros.Igual, new TValue(empresa_id));
                q.Where(new TField("AP", "Numero"), OperadoresFiltros.Igual, new TValue(NumeroAccion));

                if (q.Open())
                {
                    if (q.RowCount > 0)
                    {
                        this.colsDetalle = new TRegDetalleAccion();
                        this.colsDetalle.Numero = Convert.ToInt32(q.Data.Rows[0]["Numero"]);
                        this.colsDetalle.Fecha = Convert.ToDateTime(q.Data.Rows[0]["Fecha"]).ToString("dd/MM/yyyy");
                        this.colsDetalle.Tipo = tipoAccion;
                        this.colsDetalle.Comentario = q.Data.Rows[0].Field<string>("Comentario");
                        this.colsDetalle.Detalle1 = "";
                        this.colsDetalle.Detalle2 = "";                        
                    }
                    else
                    {
                        this.colsDetalle = new TRegDetalleAccion();
                        this.colsDetalle.MsgError = "No hay datos que mostrar";
                    }

                }
                else
                {
                    this.colsDetalle = new TRegDetalleAccion();
                    this.colsDetalle.MsgError = q.MSG_Error;
                }
            }
            catch (Exception ex)
            {
                this.colsDetalle = new TRegDetalleAccion();
                this.colsDetalle.MsgError = ex.Message;
            }
        }

        public void getDetalleInformativa(int empresa_id, int empleado_id, int NumeroAccion, string tipoAccion, string Version)
        {
            try
            {
                // The informative type is resolved by an inner join. A header whose
                // TipoAccionInformativa has no match in RH_TipoAccionInformativa yields no row.
                TJoin jTA = new TJoin(TTipoJoin.Inner, "RH_TipoAccionInformativa", "TI");
                jTA.Where(new TField("TI", "Id"), OperadoresFiltros.Igual, new TField("AP", "TipoAccionInformativa"));                

                TQuery q = new TQuery(_Transaccion.Conexion);
                q.Selected(new TField("AP", "Empleado"));
                q.Selected(new TField("AP", "Numero"));
                q.Selected(new TField("AP", "Tipo"));
                q.Selected(new TField("AP", "Comentario"));
                q.Selected(new TField("AP", "Estado"));
                q.Selected(new TField("AP", "Fecha"));
                q.Selected(new TField("TI", "nombre"));

                q.From(new TFrom("RH_AccionPersonal", "AP", true));
                q.From(jTA);

                q.Where(new TField("AP", "empleado"), OperadoresFiltros.Igual, new TValue(empleado_id));
                q.Where(new TField("AP", "empresa"), OperadoresFiltros.Igual, new TValue(empresa_id));
                q.Where(new TField("AP", "Numero"), OperadoresFiltros.Igual, new TValue(NumeroAccion));

                if (q.Open())
                {
                    if (q.RowCount > 0)
                    {
                        this.colsDetalle = new TRegDetalleAccion();
                        this.colsDetalle.Numero = Convert.ToInt32(q.Data.Rows[0]["Numero"]);
                        this.colsDetalle.Fecha = Convert.ToDateTime(q.Data.Rows[0]["Fecha"]).ToString("dd/MM/yyyy");
                        this.colsDetalle.Tipo = tipoAccion;
                        this.colsDetalle.Comentario = q.Data.Rows[0].Field<string>("Comentario");
                        // When the type name is null or empty, Detail1 is left blank instead of
                        // printing a bare "Tipo: " label.
                        if (string.IsNullOrEmpty(Convert.ToString(q.Data.Rows[0]["nombre"]))) this.colsDetalle.Detalle1 = ""; else this.colsDetalle.Detalle1 = "Tipo: "+ Convert.ToString(q.Data.Rows[0]["nombre"]);
                        this.colsDetalle.Detalle2 = "";
                    }
                    else
                    {
                        this.colsDetalle = new TRegDetalleAccion();
                        this.colsDetalle.MsgError = "No hay datos que mostrar";
                    }

                }
                else
                {
                    this.colsDetalle = new TRegDetalleAccion();
                    this.colsDetalle.MsgError = q.MSG_Error;
                }
            }
            catch (Exception ex)
            {
                this.colsDetalle = new TRegDetalleAccion();
                this.colsDetalle.MsgError = ex.Message;
            }
        }

        public void getDetalleRecargo(int empresa_id, int empleado_id, int NumeroAccion, string tipoAccion, string Version)
        {
            try
            {
                // Reads a surcharge from rh_Recargos joined to its header. Version is ignored.
                TJoin jR = new TJoin(TTipoJoin.Inner, "RH_AccionPersonal", "AP");
                jR.Where(new TField("AP", "empresa"), OperadoresFiltros.Igual, new TField("RE", "empresa"));
                jR.Where(new TField("AP", "empleado"), OperadoresFiltros.Igual, new TField("RE", "empleado"));
                jR.Where(new TField("AP", "Numero"), OperadoresFiltros.Igual, new TField("RE", "Numero"));

                TQuery q = new TQuery(_Transaccion.Conexion);
                q.Selected(new TField("AP", "Empleado"));
                q.Selected(new TField("AP", "Numero"));
                q.Selected(new TField("AP", "Tipo"));
                q.Selected(new TField("AP", "Comentario"));
                q.Selected(new TField("AP", "Estado"));
                q.Selected(new TField("AP", "Fecha"));
                q.Selected(new TField("RE", "Desde"));
                q.Selected(new TField("RE", "Planillas"));
                // The surcharge's own Tipo is renamed TipoRecargo so that it does not clash with
                // the header's Tipo.
                q.Selected(new TField("RE", "Tipo","TipoRecargo"));
                q.Selected(new TField("RE", "Monto"));

                q.From(new TFrom("rh_Recargos", "RE", true));                
                q.From(jR);

                q.Where(new TField("RE", "empleado"), OperadoresFiltros.Igual, new TValue(empleado_id));
                q.Where(new TField("RE", "empresa"), OperadoresFiltros.Igual, new TValue(empresa_id));
                q.Where(new TField("RE", "Numero"), OperadoresFiltros.Igual, new TValue(NumeroAccion));

                if (q.Open())
                {
                    if (q.RowCount > 0)
                    {
                        this.colsDetalle = new TRegDetalleAccion();
                        this.colsDetalle.Numero = Convert.ToInt32(q.Data.Rows[0]["Numero"]);
                        this.colsDetalle.Fecha = Convert.ToDateTime(q.Data.Rows[0]["Fecha"]).ToString("dd/MM/yyyy");
                        this.colsDetalle.Tipo = tipoAccion;
                        this.colsDetalle.Comentario = q.Data.Rows[0].Field<string>("Comentario");
                        // Planillas is converted with Convert.ToInt32 and printed without
                        // formatting, for example "Desde : <date> Planillas: 3".
                        this.colsDetalle.Detalle1 = "Desde : " + Convert.ToDateTime(q.Data.Rows[0]["Desde"]).ToString("dd/MM/yyyy") + " Planillas: "+ Convert.ToInt32(q.Data.Rows[0]["Planillas"]).ToString();
                        // Only an exact "P" selects the percentage label. Any other value,
                        // including an empty one, is labelled as an amount. Both branches print
                        // the value with the grouped two-decimal pattern, for example 1500 as
                        // "1,500.00".
                        if(Convert.ToString(q.Data.Rows[0]["TipoRecargo"])=="P")
                            this.colsDetalle.Detalle2 = "Tipo : Porcentaje  Valor : " + string.Format("{0:0,0.00}", Convert.ToDecimal(q.Data.Rows[0]["Monto"])); 
                        else
                            this.colsDetalle.Detalle2 = "Tipo : Monto   Valor : " + string.Format("{0:0,0.00}", Convert.ToDecimal(q.Data.Rows[0]["Monto"]));
                    }
                    else
                    {
                        this.colsDetalle = new TRegDetalleAccion();
                        this.colsDetalle.MsgError = "No hay datos que mostrar";
                    }

                }
                else
                {
                    this.colsDetalle = new TRegDetalleAccion();
                    this.colsDetalle.MsgError = q.MSG_Error;
                }
            }
            catch (Exception ex)
            {
                this.colsDetalle = new TRegDetalleAccion();
                this.colsDetalle.MsgError = ex.Message;
            }
        }

        public void getDetalleInclusion(int empresa_id, int empleado_id, int NumeroAccion, string tipoAccion, string Version)
        {
            // Reads an inclusion action. It shows the employee's current location and base salary,
            // taken from pl_empleados, not from data stored with the action.
            try
            {
                // The employee table is left-joined, but the inner joins below test EM's columns.
                // An action without an employee row, or an employee whose location does not
                // resolve, therefore yields no row.
                TJoin jE = new TJoin(TTipoJoin.Left, "pl_empleados", "EM");
                jE.Where(new TField("EM", "empresa"), OperadoresFiltros.Igual, new TField("AP", "empresa"));
                jE.Where(new TField("EM", "empleado"), OperadoresFiltros.Igual, new TField("AP", "empleado"));                

                // The location chain has the same shape as in the transfer reader. Area is matched
                // by id, department by area and id, section by area, department and id, and office
                // by all four keys.
                TJoin jAR = new TJoin(TTipoJoin.Inner, "pl_areas", "AR");
                jAR.Where(new TField("AR", "Id"), OperadoresFiltros.Igual, new TField("EM", "area")); 

                TJoin jD = new TJoin(TTipoJoin.Inner, "pl_departamentos", "DE");
                jD.Where(new TField("DE", "Area"), OperadoresFiltros.Igual, new TField("EM", "Area"));
                jD.Where(new TField("DE", "Id"), OperadoresFiltros.Igual, new TField("EM", "Depto"));

                TJoin jS = new TJoin(TTipoJoin.Inner, "pl_secciones", "SE");
                jS.Where(new TField("SE", "Area"), OperadoresFiltros.Igual, new TField("EM", "Area"));
                jS.Where(new TField("SE", "Depto"), OperadoresFiltros.Igual, new TField("EM", "Depto"));
                jS.Where(new TField("SE", "Id"), OperadoresFiltros.Igual, new TField("EM", "Seccion"));

                TJoin jO = new TJoin(TTipoJoin.Inner, "pl_oficinas", "O");
                jO.Where(new TField("O", "Area"), OperadoresFiltros.Igual, new TField("EM", "Area"));
                jO.Where(new TField("O", "Depto"), OperadoresFiltros.Igual, new TField("EM", "Depto"));
                jO.Where(new TField("O", "Seccion"), OperadoresFiltros.Igual, new TField("EM", "Seccion"));
                jO.Where(new TField("O", "Id"), OperadoresFiltros.Igual, new TField("EM", "Oficina"));

                TQuery q = new TQuery(_Transaccion.Conexion);
                q.Selected(new TField("AP", "Empleado"));
                q.Selected(new TField("AP", "Numero"));
                q.Selected(new TField("AP", "Tipo"));
                q.Selected(new TField("AP", "Comentario"));
                q.Selected(new TField("AP", "Estado"));
                q.Selected(new TField("AP", "Fecha"));
                q.Selected(new TField("AR", "descripcion","Area"));
                q.Selected(new TField("DE", "descripcion","Departamento"));
                q.Selected(new TField("SE", "descripcion","Seccion"));
                q.Selected(new TField("O", "descripcion","Oficina"));
                q.Selected(new TField("EM", "SalarioBase"));

                q.From(new TFrom("RH_AccionPersonal", "AP", true));
                q.From(jE);
                q.From(jAR);
                q.From(jD);
                q.From(jS);
                q.From(jO);

                q.Where(new TField("AP", "empleado"), OperadoresFiltros.Igual, new TValue(empleado_id));
                q.Where(new TField("AP", "empresa"), OperadoresFiltros.Igual, new TValue(empresa_id));
                q.Where(new TField("AP", "Numero"), OperadoresFiltros.Igual, new TValue(NumeroAccion));

                if (q.Open())
                {
                    if (q.RowCount > 0)
                    {
                        this.colsDetalle = new TRegDetalleAccion();
                        this.colsDetalle.Numero = Convert.ToInt32(q.Data.Rows[0]["Numero"]);
                        this.colsDetalle.Fecha = Convert.ToDateTime(q.Data.Rows[0]["Fecha"]).ToString("dd/MM/yyyy");
                        this.colsDetalle.Tipo = tipoAccion;
                        this.colsDetalle.Comentario = q.Data.Rows[0].Field<string>("Comentario");
                        // The four names are separated by " - " and the text starts with a space.
                        // Missing names become empty segments.
                        this.colsDetalle.Detalle1 = " Ubicación : "+ Convert.ToString(q.Data.Rows[0]["Area"]) + " - " + Convert.ToString(q.Data.Rows[0]["Departamento"]) + " - " + Convert.ToString(q.Data.Rows[0]["Seccion"]) + " - " + Convert.ToString(q.Data.Rows[0]["Oficina"]);
                        // The salary uses the grouped pattern, for example 25000 as "25,000.00". A
                        // DBNull salary makes Convert.ToDecimal throw, and the catch block reports
                        // it.
                        this.colsDetalle.Detalle2 = " Salario Base : "+ string.Format("{0:0,0.00}",Convert.ToDecimal(q.Data.Rows[0]["SalarioBase"]));
                    }
                    else
                    {
                        this.colsDetalle = new TRegDetalleAccion();
                        this.colsDetalle.MsgError = "No hay datos que mostrar";
                    }

                }
                else
                {
                    this.colsDetalle = new TRegDetalleAccion();
                    this.colsDetalle.MsgError = q.MSG_Error;
                }
            }
            catch (Exception ex)
            {
                this.colsDetalle = new TRegDetalleAccion();
                this.colsDetalle.MsgError = ex.Message;
            }
        }

        public void getDetalleSuspencion(int empresa_id, int empleado_id, int NumeroAccion, string tipoAccion, string Version)
        {
            // Reads a suspension. "V" uses RH_Suspencion with its header, and "N" uses the
            // periodic header. Any other Version leaves colsDetalle unchanged.
            try
            {
                if (Version == "V")
                {
                    TJoin jSU = new TJoin(TTipoJoin.Inner, "RH_AccionPersonal", "AC");
                    jSU.Where(new TField("AC", "empresa"), OperadoresFiltros.Igual, new TField("S", "empresa"));
                    jSU.Where(new TField("AC", "empleado"), OperadoresFiltros.Igual, new TField("S", "empleado"));
                    jSU.Where(new TField("AC", "Numero"), OperadoresFiltros.Igual, new TField("S", "Numero"));

                    TQuery q = new TQuery(_Transaccion.Conexion);
                    q.Selected(new TField("S", "Empleado"));
                    q.Selected(new TField("S", "Numero"));
                    q.Selected(new TValue("Suspencion", "Tipo"));
                    q.Selected(new TField("S", "Motivo"));
                    q.Selected(new TField("S", "Estado"));
                    q.Selected(new TField("S", "Desde"));
                    q.Selected(new TField("S", "Hasta"));
                    q.Selected(new TField("S", "DiasAAplicar"));
                    q.Selected(new TField("S", "DiasSaldo"));
                    q.Selected(new TField("AC", "Fecha"));
                    q.Selected(new TField("AC", "Comentario"));

                    q.From(new TFrom("RH_Suspencion", "S", true));
                    q.From(jSU);

                    q.Where(new TField("S", "empleado"), OperadoresFiltros.Igual, new TValue(empleado_id));
                    q.Where(new TField("S", "empresa"), OperadoresFiltros.Igual, new TValue(empresa_id));
                    q.Where(new TField("S", "Numero"), OperadoresFiltros.Igual, new TValue(NumeroAccion));

                    if (q.Open())
                    {
                        if (q.RowCount > 0)
                        {
                            this.colsDetalle = new TRegDetalleAccion();
                            this.colsDetalle.Numero = Convert.ToInt32(q.Data.Rows[0]["Numero"]);
                            this.colsDetalle.Fecha = Convert.ToDateTime(q.Data.Rows[0]["Fecha"]).ToString("dd/MM/yyyy");
                            this.colsDetalle.Tipo = tipoAccion;
                            this.colsDetalle.Comentario = q.Data.Rows[0].Field<string>("Comentario");
                            this.colsDetalle.Detalle1 = "Desde: " + Convert.ToDateTime(q.Data.Rows[0]["Desde"]).ToString("dd/MM/yyyy") + " -  Hasta: " + Convert.ToDateTime(q.Data.Rows[0]["Hasta"]).ToString("dd/MM/yyyy");
                            // This branch unboxes DiasAAplicar as double, unlike the decimal used
                            // in the "N" branch. It succeeds only if the provider returns that
                            // exact type; otherwise the catch block reports an
                            // InvalidCastException.
                            this.colsDetalle.Detalle2 = "Días :" + string.Format("{0:0.00}", (double)q.Data.Rows[0]["DiasAAplicar"]);
                        }
                        else
                        {
                            this.colsDetalle = new TRegDetalleAccion();
                            this.colsDetalle.MsgError = "No hay datos que mostrar";
                        }

                    }
                    else
                    {
                        this.colsDetalle = new TRegDetalleAccion();
                        this.colsDetalle.MsgError = q.MSG_Error;
                    }
                }
                else if (Version == "N")
                {
                    // The "N" branch reads dates and days straight from the header, with no join.
                    TQuery q = new TQuery(_Transaccion.Conexion);
                    q.Selected(new TField("E", "Empleado"));
                    q.Selected(new TField("E", "Numero"));
                    q.Selected(new TField("E", "Tipo"));
                    q.Selected(new TField("E", "Comentario"));
                    q.Selected(new TField("E", "Estado"));
                    q.Selected(new TField("E", "Fecha"));
                    q.Selected(new TField("E", "DiasAAplicar"));
                    q.Selected(new TField("E", "Desde"));
                    q.Selected(new TField("E", "Hasta"));
                    q.Selected(new TField("E", "TipoAccion"));                    

                    q.From(new TFrom("RH_AccionPeriodicoEncabezado", "E", true));                    

                    q.Where(new TField("E", "empleado"), OperadoresFiltros.Igual, new TValue(empleado_id));
                    q.Where(new TField("E", "empresa"), OperadoresFiltros.Igual, new TValue(empresa_id));
                    q.Where(new TField("E", "Numero"), OperadoresFiltros.Igual, new TValue(NumeroAccion));

                    if (q.Open())
                    {
                        if (q.RowCount > 0)
                        {
                            this.colsDetalle = new TRegDetalleAccion();
                            this.colsDetalle.Numero = Convert.ToInt32(q.Data.Rows[0]["Numero"]);
                            this.colsDetalle.Fecha = Convert.ToDateTime(q.Data.Rows[0]["Fecha"]).ToString("dd/MM/yyyy");
                            this.colsDetalle.Tipo = tipoAccion;
                            this.colsDetalle.Comentario = q.Data.Rows[0].Field<string>("Comentario");
                            this.colsDetalle.Detalle1 = "Desde: " + Convert.ToDateTime(q.Data.Rows[0]["Desde"]).ToString("dd/MM/yyyy") + " -  Hasta: " + Convert.ToDateTime(q.Data.Rows[0]["Hasta"]).ToString("dd/MM/yyyy");
                            this.colsDetalle.Detalle2 = "Días :" + string.Format("{0:0.00}", (decimal)q.Data.Rows[0]["DiasAAplicar"]);
                        }
                        else
                        {
                            this.colsDetalle = new TRegDetalleAccion();
                            this.colsDetalle.MsgError = "No hay datos que mostrar";
                        }

                    }
                    else
                    {
                        
                        this.colsDetalle = new TRegDetalleAccion();
                        this.colsDetalle.MsgError = q.MSG_Error;
                    }
                }                
            }
            catch (Exception ex)
            {
                this.colsDetalle = new TRegDetalleAccion();
                this.colsDetalle.MsgError = ex.Message;
            }

        }

        /// <summary>
        /// Entry point for one action: it maps the code to a display label and runs the matching
        /// reader, which fills colsDetalle. It returns true whatever happened, so success has to be
        /// judged from colsDetalle.MsgError.
        /// </summary>
        public bool getDetalleAccion(int empresa_id, int empleado_id, int NumeroAccion, string tipoAccion, string Version)
        {
            string tipo = "";            
            // The codes are matched exactly and case-sensitively. A code that matches no case runs
            // nothing, and colsDetalle keeps its previous value.
            switch (tipoAccion)
            {
                case "AU":
                    tipo = "Aumentos de Salario";
                    this.getDetalleAumento(empresa_id, empleado_id, NumeroAccion, tipo, Version);
                    break;
                case "OC":
                    tipo = "Cambio de Puesto";
                    this.getDetalleCambioPuesto(empresa_id, empleado_id, NumeroAccion, tipo, Version);
                    break;
                case "CA":
                    tipo = "Cambio de Categoria";
                    this.getDetalleCambioCategoria(empresa_id, empleado_id, NumeroAccion, tipo, Version);
                    break;
                case "VA":
                    tipo = "Vacaciones";
                    this.getDetalleVacaciones(empresa_id, empleado_id, NumeroAccion, tipo, Version);
                    break;
                case "PE":
                    tipo = "Permisos";
                    this.getDetallePermiso(empresa_id, empleado_id, NumeroAccion, tipo, Version);
                    break;
                // For "EX" only the label is set; no reader is called, so colsDetalle is not
                // refreshed.
                case "EX":
                    tipo = "Liquidación";
                    break;
                case "IN":
                    tipo = "Incapacidad";
                    this.getDetalleIncapacidad(empresa_id, empleado_id, NumeroAccion, tipo, Version);
                    break;
                // Some codes are three letters long ("TRA", "OTR", "REC"), so callers must pass
                // the full code.
                case "TRA":
                    tipo = "Traslado";
                    this.getDetalleTraslado(empresa_id, empleado_id, NumeroAccion, tipo, Version);
                    break;
                case "AM":
                    tipo = "Amonestación";
                    this.getDetalleAmonestacion(empresa_id, empleado_id, NumeroAccion, tipo, Version);
                    break;
                case "SU":
                    tipo = "Suspención";
                    this.getDetalleSuspencion(empresa_id, empleado_id, NumeroAccion, tipo, Version);
                    break;
                // "OTR" is routed to the informative-action reader.
                case "OTR":
                    tipo = "Informativa";
                    this.getDetalleInformativa(empresa_id, empleado_id, NumeroAccion, tipo, Version);
                    break;
                case "REC":
                    tipo = "Recargos";
                    this.getDetalleRecargo(empresa_id, empleado_id, NumeroAccion, tipo, Version);
                    break;
                case "IC":
                    tipo = "Inclusion";
                    this.getDetalleInclusion(empresa_id, empleado_id, NumeroAccion, tipo, Version);
                    break;


            }

            return true;
        }

        /// <summary>
        /// Finds a header of the given action type for an employee, skipping headers whose status
        /// is "N". It copies the first match into colsDetalle, including its stored type code and
        /// status.
        /// </summary>
        public bool getDetalleCese(int empresa_id, int empleado_id, string tipoAccion)
        {
            // Starts as true and becomes false only when the query fails or throws. Finding
            // nothing still returns true, with MsgError set.
            bool result = true;
            try
            {
                TQuery q = new TQuery(_Transaccion.Conexion);
                q.Selected(new TField("AP", "Empresa"));
                q.Selected(new TField("AP", "Empleado"));
                q.Selected(new TField("AP", "Numero"));
                q.Selected(new TField("AP", "Tipo"));
                q.Selected(new TField("AP", "Comentario"));
                q.Selected(new TField("AP", "Estado"));
                q.Selected(new TField("AP", "Fecha"));
                q.Selected(new TField("AP", "TipoAccionInformativa"));

                q.From(new TFrom("RH_AccionPersonal", "AP", true));


                q.Where(new TField("AP", "empleado"), OperadoresFiltros.Igual, new TValue(empleado_id));
                q.Where(new TField("AP", "empresa"), OperadoresFiltros.Igual, new TValue(empresa_id));
                // The status must differ from "N". Any other value, or a NULL handled by the
                // database's comparison rules, decides whether a header counts.
                q.Where(new TField("AP", "Estado"), OperadoresFiltros.Diferente, new TValue("N"));
                q.Where(new TField("AP", "Tipo"), OperadoresFiltros.Igual, new TValue(tipoAccion));

                if (q.Open())
                {
                    // Several matching headers can exist. The query has no ordering, so which one
                    // arrives as row 0 is up to the database.
                    if (q.RowCount > 0)
                    {
                        this.colsDetalle = new TRegDetalleAccion();
                        this.colsDetalle.Empresa = Convert.ToInt32(q.Data.Rows[0]["Empresa"]);
                        this.colsDetalle.Empleado = Convert.ToInt32(q.Data.Rows[0]["Empleado"]);
                        this.colsDetalle.Numero = Convert.ToInt32(q.Data.Rows[0]["Numero"]);
                        this.colsDetalle.Fecha = Convert.ToDateTime(q.Data.Rows[0]["Fecha"]).ToString("dd/MM/yyyy");
                        this.colsDetalle.Tipo = q.Data.Rows[0].Field<string>("Tipo");
                        this.colsDetalle.Comentario = q.Data.Rows[0].Field<string>("Comentario");
                        this.colsDetalle.Estado = q.Data.Rows[0].Field<string>("Estado");
                        // Convert.ToInt32 throws on a DBNull TipoAccionInformativa, and the catch
                        // block then returns false.
                        this.colsDetalle.TipoAccionInformativa = Convert.ToInt32(q.Data.Rows[0]["TipoAccionInformativa"]);
                    }
                    else
                    {
                        // No matching header leaves result true; the caller must check MsgError to
                        // tell "found" from "not found".
                        this.colsDetalle = new TRegDetalleAccion();
                        this.colsDetalle.MsgError = "No hay datos que mostrar";
                    }

                }
                else
                {
                    this.colsDetalle = new TRegDetalleAccion();
                    this.colsDetalle.MsgError = q.MSG_Error;
                    result = false;
                }
            }
            catch (Exception ex)
            {
                this.colsDetalle = new TRegDetalleAccion();
                this.colsDetalle.MsgError = ex.Message;
                result = false;
            }
            return result;
        }

        /// <summary>
        /// Calls the RH_AplicarVacaciones stored procedure with twelve input values and returns
        /// what Execute reports. On an exception it logs the message, stores it in the manager's
        /// own MsgError (not colsDetalle) and returns false.
        /// </summary>
        public bool AplicarVacaciones(int Empresa, int Empleado, string Comentario, decimal SalDia, int DiasNoLab,
            int DiasVaca, string TAP_Vacaciones, decimal Dias, string Desde, string Hasta, int NumeroAP, int idDetalleAP)

        {
            Boolean Resultado = false;

            try
            {
                // The procedure runs on the same connection as the queries in this class.
                TStoreProcedure sp = new TStoreProcedure(_Transaccion.Conexion);
                sp.ResultData = true;
                sp.SpName = "RH_AplicarVacaciones";
                // Parameters are added by position only, with no names. Their order must match the
                // procedure's declared parameter order, starting with company and employee, then
                // comment, daily salary and the day counts.
                sp.Param(new TValue(Empresa), TTipoParamSP.Input);
                sp.Param(new TValue(Empleado), TTipoParamSP.Input);
                sp.Param(new TValue(Comentario), TTipoParamSP.Input);
                sp.Param(new TValue(SalDia), TTipoParamSP.Input);
                sp.Param(new TValue(DiasNoLab), TTipoParamSP.Input);
                sp.Param(new TValue(DiasVaca), TTipoParamSP.Input);
                sp.Param(new TValue(TAP_Vacaciones), TTipoParamSP.Input);
                sp.Param(new TValue(Dias), TTipoParamSP.Input);
                // The period bounds are sent as strings exactly as received, so the database
                // interprets their date format.
                sp.Param(new TValue(Desde), TTipoParamSP.Input);
                sp.Param(new TValue(Hasta), TTipoParamSP.Input);
                sp.Param(new TValue(NumeroAP), TTipoParamSP.Input);
                sp.Param(new TValue(idDetalleAP), TTipoParamSP.Input);
                // The boolean from Execute is passed straight back. A failure that Execute reports
                // without throwing reaches the caller only as false.
                Resultado = sp.Execute();

                return Resultado;
            }
            catch (Exception ex)
            {
                // Logs the exception through the shared message helper, tagged with this method's
                // name, before recording it locally.
                WELVAVEX.Mensajes.Metodos.Save_Msg(this, ex.Message, "AplicarVacaciones");
                this.MsgError = ex.Message;
                Resultado = false;
                return Resultado;
            }            
        }

    }
}
