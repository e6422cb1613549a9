/*
 * Reads and writes personnel-action records for a company's employees, going through the query,
 * union, insert, update, delete and stored-procedure builders that share the inherited
 * `_Transaccion.Conexion` connection. The query methods translate short action codes into Spanish
 * labels with CASE expressions. They copy each result row into a new `TRegAccionPersonal` and
 * publish the whole list through `ListaAcciones`. Some queries merge single actions from
 * RH_AccionPersonal with periodic actions from RH_AccionPeriodicoEncabezado, tagging each row "V"
 * or "N" in a Version column. The write methods (`Guardar`, `Modificar`, `Anular`,
 * `ActualizarEstado`, `Eliminar`) and `ListKey` all act on the record held in `cols`, keyed by
 * Empresa, Empleado_id and Numero, so the caller fills `cols` before calling them. Failures are
 * reported through `MsgError`, through a `MsgError` on a returned record, or through a single
 * error entry in the list, depending on the method.
 */
using System;
using System.Collections.Generic;
using System.Data;
using WELVAVEX.AccesoDatos;
using WELVAVEX.AccesoTablas;
using WELVAVEX.Comunicaciones;
using WELVAVEX.Mensajes;

namespace WELVAVEX.Planillas
{
    /// <summary>
    /// Table manager for personnel actions, built on `TManagerTable`, which supplies
    /// `_Transaccion`, `_Data`, `MsgError` and `Clear`. One instance carries state between calls:
    /// `cols` is both the input record for the write methods and the last record a query produced,
    /// so calling a query between loading a record and saving it replaces what will be saved.
    /// </summary>
    public class TAccionPersonal : TManagerTable
    {
        /// <summary>
        /// Result of the most recent list query. Several methods also put a single record here
        /// whose only meaningful field is `MsgError`, so callers check the return value or that
        /// field before treating entries as data.
        /// </summary>
        public List<TRegAccionPersonal> ListaAcciones { get; set; }
        /// <summary>
        /// Current record. `ListKey`, `Modificar`, `Anular`, `ActualizarEstado`, `Guardar` and
        /// `Eliminar` read their key from it. Every query loop reassigns it per row, so after a
        /// list query it refers to the last row added (or to an error record).
        /// </summary>
        public TRegAccionPersonal cols { get; set; }
        /// <summary>
        /// Last record built by `getAccionPersonalEmpresa`; the same object is also returned to the
        /// caller.
        /// </summary>
        public TRegParametrosExpediente Param { get; set; }

        /// <summary>
        /// Starts `cols` as an empty record, so methods that read `cols.Empresa` or `cols.Numero`
        /// do not hit a null reference before the caller assigns one. `MsgError` starts empty.
        /// </summary>
        public TAccionPersonal(Acceso_Generico pconexion) : base(pconexion)
        {
            cols = new TRegAccionPersonal();
            MsgError = "";
        }

        /// <summary>
        /// Looks up a company's name by id and returns it wrapped in a parameters record with the
        /// employee fields blanked (empty name, number 0). Every path, including an exception,
        /// returns a non-null record; failures are signalled only by its `MsgError`, set to "No hay
        /// Datos" when no row matches, the query's error when the open fails, or the exception
        /// text.
        /// </summary>
        public TRegParametrosExpediente getAccionPersonalEmpresa(int empresa_id)
        {
            try
            {
                TQuery Query = new TQuery(_Transaccion.Conexion);
                Query.Selected(new TField("E", "Nombre"));
                Query.From(new TFrom("Empresas", "E"));
                // Only the first matching row is read below, so an id matching several rows still
                // yields one name.
                Query.Where(new TField("E", "id"), OperadoresFiltros.Igual, new TValue(empresa_id));

                if (Query.Open())
                {
                    if (Query.RowCount > 0)
                    {
                        // Success path: `NombreEmpleado` and `NumeroEmpleado` are set to neutral
                        // values so the caller gets a record with just the company filled in.
                        Param = new TRegParametrosExpediente();
                        Param.NombreEmpleado = "";
                        Param.NombreEmpresa = Query.Data.Rows[0].Field<string>("Nombre");
                        Param.NumeroEmpleado = 0;
                        return Param;
                    }
                    else
                    {
                        // No company with that id: the record carries only the message, and
                        // `NombreEmpresa` stays unset.
                        Param = new TRegParametrosExpediente();
                        Param.MsgError = "No hay Datos";
                        return Param;
                    }
                }
                else
                {
                    Param = new TRegParametrosExpediente();
                    Param.MsgError = Query.MSG_Error;
                    return Param;
                }
            }
            catch (Exception ex)
            {
                // An exception, for example a null Nombre that `Field<string>` returns as null is
                // fine, but a connection failure lands here, and is turned into a record rather
                // than rethrown.
                Param = new TRegParametrosExpediente();
                Param.MsgError = ex.Message;
                return Param;
            }
        }

        /// <summary>
        /// Lists one employee's actions between two dates, optionally of one type, from both
        /// RH_AccionPersonal and RH_AccionPeriodicoEncabezado, merged with a union. Each row
        /// becomes a record whose `id` combines source tag, type code and number. An empty `Tipo`
        /// means every type. Returns true with `ListaAcciones` set when the code runs through,
        /// including when the union fails to open (one error record) or finds nothing (empty list).
        /// Returns false only on an exception, with a single error record as the list.
        /// </summary>
        public Boolean getAccionPersonal(int empresa_id, int empleado_id, string Tipo, string Desde, string Hasta)
        {
            List<TRegAccionPersonal> Lista = new List<TRegAccionPersonal>();
            try
            {
                TUnion Union = new TUnion(_Transaccion.Conexion);

                TQuery Query = new TQuery(_Transaccion.Conexion);
                TQuery Query1 = new TQuery(_Transaccion.Conexion);

                // Maps the raw `AP.Tipo` code to a label in a column named "Tipos". A code not
                // listed, for example "XYZ", falls to the default "No Determinada", while "AU"
                // becomes "Aumentos de Salario".
                TCase AccionPersonal = new TCase(new TField("AP", "Tipo"), new TValue("No Determinada"), "Tipos");
                AccionPersonal.AddWhen(new TValue("IC"), new TValue("Inclusión"));
                AccionPersonal.AddWhen(new TValue("AU"), new TValue("Aumentos de Salario"));
                AccionPersonal.AddWhen(new TValue("OC"), new TValue("Cambio de Puesto"));
                AccionPersonal.AddWhen(new TValue("CA"), new TValue("Cambio de Categoria"));
                AccionPersonal.AddWhen(new TValue("VA"), new TValue("Vacaciones"));
                AccionPersonal.AddWhen(new TValue("PE"), new TValue("Permisos"));
                AccionPersonal.AddWhen(new TValue("EX"), new TValue("Liquidación"));
                AccionPersonal.AddWhen(new TValue("IN"), new TValue("Incapacidad"));
                AccionPersonal.AddWhen(new TValue("TRA"), new TValue("Traslado"));
                AccionPersonal.AddWhen(new TValue("AM"), new TValue("Amonestación"));
                AccionPersonal.AddWhen(new TValue("SU"), new TValue("Suspención"));
                AccionPersonal.AddWhen(new TValue("OTR"), new TValue("Informativa"));
                AccionPersonal.AddWhen(new TValue("REC"), new TValue("Recargos"));

                // Employee rows drive the query and actions are left-joined on company and
                // employee. The WHERE conditions on AP columns further down still drop employees
                // with no matching action.
                TJoin Join = new TJoin(TTipoJoin.Left, "RH_AccionPersonal", "AP");
                Join.Where(new TField("AP", "empresa"), OperadoresFiltros.Igual, new TField("I", "empresa"));
                Join.Where(new TField("AP", "empleado"), OperadoresFiltros.Igual, new TField("I", "empleado"));

                Query.Selected(new TField("I", "Empleado"));
                Query.Selected(new TField("I", "Empresa"));
                Query.Selected(new TField("I", "Nombre"));
                Query.Selected(new TField("I", "Apellido1"));
                Query.Selected(new TField("I", "Apellido2"));
                Query.Selected(new TField("AP", "Numero"));
                Query.Selected(new TField("AP", "Tipo"));
                Query.Selected(new TField("AP", "Fecha"));
                Query.Selected(new TField("AP", "Comentario"));
                Query.Selected(new TField("AP", "Estado"));
                Query.Selected(AccionPersonal);
                // Constant column tagging these rows as coming from RH_AccionPersonal. The second
                // query tags its rows "N", and the tag becomes the first part of each record's
                // `id`.
                Query.Selected(new TValue("V","Version"));

                Query.From(new TFrom("Pl_Empleados", "I"));
                Query.From(Join);
                Query.Where(new TField("I", "empresa"), OperadoresFiltros.Igual, new TValue(empresa_id));
                Query.Where(new TField("I", "empleado"), OperadoresFiltros.Igual, new TValue(empleado_id));

                // The type filter is applied only for a non-empty `Tipo`. A null `Tipo` is not
                // equal to "" and would add a filter on a null value.
                if (Tipo != "")
                {
                    Query.Where(new TField("AP", "Tipo"), OperadoresFiltros.Igual, new TValue(Tipo));
                }

                // The date bounds are passed through `string.Format` and compared against
                // `AP.Fecha` as text values. Both bounds are inclusive.
                Query.Where(new TField("AP", "Fecha"), OperadoresFiltros.MayorOIgual, new TValue(string.Format("{0:yyyyMMdd}", Desde)));
                Query.Where(new TField("AP", "Fecha"), OperadoresFiltros.MenorOIgual, new TValue(string.Format("{0:yyyyMMdd}", Hasta)));
                // Actions whose Estado is "N" are left out of the listing.
                Query.Where(new TField("AP", "Estado"), OperadoresFiltros.Diferente, new TValue("N"));

                // Second half of the union: periodic action headers, reusing alias AP and the same
                // employee join, so the column references below resolve against this table
                // instead.
                TJoin Join1 = new TJoin(TTipoJoin.Left, "RH_AccionPeriodicoEncabezado", "AP");
                Join1.Where(new TField("AP", "empresa"), OperadoresFiltros.Igual, new TField("I", "empresa"));
                Join1.Where(new TField("AP", "empleado"), OperadoresFiltros.Igual, new TField("I", "empleado"));

                TCase AccionPersonal1 = new TCase(new TField("AP", "TipoAccion"), new TValue("No Determinada"), "Tipos");
                AccionPersonal1.AddWhen(new TValue("IC"), new TValue("Inclusión"));
                AccionPersonal1.AddWhen(new TValue("AU"), new TValue("Aumentos de Salario"));
                AccionPersonal1.AddWhen(new TValue("OC"), new TValue("Cambio de Puesto"));
                AccionPersonal1.AddWhen(new TValue("CA"), new TValue("Cambio de Categoria"));
                AccionPersonal1.AddWhen(new TValue("VA"), new TValue("Vacaciones"));
                AccionPersonal1.AddWhen(new TValue("PE"), new TValue("Permisos"));
                AccionPersonal1.AddWhen(new TValue("EX"), new TValue("Liquidación"));
                AccionPersonal1.AddWhen(new TValue("IN"), new TValue("Incapacidad"));
                AccionPersonal1.AddWhen(new TValue("TRA"), new TValue("Traslado"));
                AccionPersonal1.AddWhen(new TValue("AM"), new TValue("Amonestación"));
                AccionPersonal1.AddWhen(new TValue("SU"), new TValue("Suspención"));
                AccionPersonal1.AddWhen(new TValue("OTR"), new TValue("Informativa"));
                AccionPersonal1.AddWhen(new TValue("REC"), new TValue("Recargos"));
                AccionPersonal1.AddWhen(new TValue("HNL"), new TValue("HNL"));

                Query1.Selected(new TField("I", "Empleado"));
                Query1.Selected(new TField("I", "Empresa"));
                Query1.Selected(new TField("I", "Nombre"));
                Query1.Selected(new TField("I", "Apellido1"));
                Query1.Selected(new TField("I", "Apellido2"));
                Query1.Selected(new TField("AP", "Numero"));
                // The header's TipoAccion is aliased to "Tipo" so both union halves expose the
                // same column names in the same order, which the row loop relies on when reading
                // "Tipo".
                Query1.Selected(new TField("AP", "TipoAccion", "Tipo"));
                Query1.Selected(new TField("AP", "Fecha"));
                Query1.Selected(new TField("AP", "Comentario"));
                Query1.Selected(new TField("AP", "Estado"));
                Query1.Selected(AccionPersonal1);
                // Tags periodic rows with "N", so a periodic action and a single action that share
                // type and number still get different ids, for example "N-VA-7" and "V-VA-7".
                Query1.Selected(new TValue("N", "Version"));

                Query1.From(new TFrom("Pl_Empleados", "I"));
                Query1.From(Join1);
                
                Query1.Where(new TField("I", "empresa"), OperadoresFiltros.Igual, new TValue(empresa_id));
                Query1.Where(new TField("I", "empleado"), OperadoresFiltros.Igual, new TValue(empleado_id));

                if (Tipo != "")
                {
                    Query1.Where(new TField("AP", "TipoAccion"), OperadoresFiltros.Igual, new TValue(Tipo));
                }

                Query1.Where(new TField("AP", "Fecha"), OperadoresFiltros.MayorOIgual, new TValue(string.Format("{0:yyyyMMdd}", Desde)));
                Query1.Where(new TField("AP", "Fecha"), OperadoresFiltros.MenorOIgual, new TValue(string.Format("{0:yyyyMMdd}", Hasta)));
                Query1.Where(new TField("AP", "Estado"), OperadoresFiltros.Diferente, new TValue("N"));
                // Rows with TipoAccion "HNL" are excluded from this half, so the HNL entry in the
                // CASE above never appears in this method's output.
                Query1.Where(new TField("AP", "TipoAccion"), OperadoresFiltros.Diferente, new TValue("HNL"));

                // Agregando las consultas a la Unión
                Union.AddSql(Query);
                // Order matters for the union: the first query fixes the column names read back
                // below, and the second must match it column for column.
                Union.AddSql(Query1);

                if (Union.Open())
                {
                    if (Union.RowCount > 0)
                    {
                        // Each row becomes a fresh record, so entries in the list never share an
                        // instance. `cols` ends up pointing at the last one.
                        for (int i = 0; i < Union.Data.Rows.Count; i++)
                        {
                            cols = new TRegAccionPersonal();
                            cols.Numero = Union.Data.Rows[i].Field<int>("Numero");
                            // Reads column "empleado" in lower case; `DataRow` column lookup
                            // ignores case when no exact match exists, so it resolves to the
                            // selected "Empleado" column.
                            cols.Empleado_id = Union.Data.Rows[i].Field<int>("empleado");
                            cols.Tipo = Union.Data.Rows[i].Field<string>("Tipos");
                            cols.Tipo_Accion = Union.Data.Rows[i].Field<string>("Tipo");
                            // Builds a composite id as Version, trimmed type code and number
                            // joined by dashes. Version "V", Tipo "VA " and Numero 12 give
                            // "V-VA-12". `TrimEnd` strips trailing padding that a fixed-width code
                            // column would otherwise carry into the id.
                            cols.id = Union.Data.Rows[i].Field<string>("Version") + "-" + cols.Tipo_Accion.TrimEnd() + "-" + Convert.ToString(cols.Numero);
                            // The date is formatted "yyyy/MM/dd". In .NET the "/" in a custom
                            // format is the current culture's date separator, so the text depends
                            // on the thread culture. `Field<DateTime>` throws on a null Fecha,
                            // which lands in the catch.
                            cols.Fecha = Union.Data.Rows[i].Field<DateTime>("Fecha").ToString("yyyy/MM/dd");
                            cols.Estado = Union.Data.Rows[i].Field<string>("Estado");
                            cols.Comentario = Union.Data.Rows[i].Field<string>("Comentario");
                            Lista.Add(cols);
                        }
                    }
                    else
                    {
                    }
                }
                else
                {
                    // A failed open yields a one-element list holding the error. The method still
                    // returns true below because the list is not null.
                    cols = new TRegAccionPersonal();
                    cols.MsgError = Union.MSG_Error;
                    Lista.Add(cols);
                }

                // `Lista` is created at the top of the method and never reassigned, so this branch
                // is the one taken whenever execution reaches here.
                if (Lista != null)
                {
                    ListaAcciones = Lista;
                    return true;
                }
                else
                {
                    return false;
                }
            }
            catch (Exception ex)
            {
                // On an exception the partially filled list is kept and the error record is
                // appended after any rows already read, then published and false returned.
                cols = new TRegAccionPersonal();
                cols.MsgError = ex.Message;
                Lista.Add(cols);
                ListaAcciones = Lista;
                return false;
            }
        }

        /// <summary>
        /// Lists a company's actions in a date range, filtered by action status, employee status
        /// and optionally type ("TOD" means any type). It unions single actions joined to RH_Cese
        /// with periodic actions joined to their detail rows. Each record carries full name, period
        /// (Desde/Hasta), raw type code, label and source tag. Returns false with one error record
        /// when the union fails or returns no rows ("No hay datos por mostrar"), or on an
        /// exception. Otherwise it returns true with the filled list.
        /// </summary>
        public Boolean ConsultaAccionesPersonal(int empresa_id, string estadoAP, string estadoEmp, DateTime Desde, DateTime Hasta, string pTipoAccion)
        {
            List<TRegAccionPersonal> Lista = new List<TRegAccionPersonal>();
            try
            {
                TUnion Union = new TUnion(_Transaccion.Conexion);

                TQuery Query = new TQuery(_Transaccion.Conexion);
                TQuery Query1 = new TQuery(_Transaccion.Conexion);

                // Same code-to-label mapping as in `getAccionPersonal` plus "HNL" and "CE", but
                // the label column here is named "AccionPersonal", which the row loop reads into
                // `cols.AccionPersonal`.
                TCase AccionPersonal = new TCase(new TField("AP", "Tipo"), new TValue("No Determinada"), "AccionPersonal");
                AccionPersonal.AddWhen(new TValue("IC"), new TValue("Inclusión"));
                AccionPersonal.AddWhen(new TValue("AU"), new TValue("Aumentos de Salario"));
                AccionPersonal.AddWhen(new TValue("OC"), new TValue("Cambio de Puesto"));
                AccionPersonal.AddWhen(new TValue("CA"), new TValue("Cambio de Categoria"));
                AccionPersonal.AddWhen(new TValue("VA"), new TValue("Vacaciones"));
                AccionPersonal.AddWhen(new TValue("PE"), new TValue("Permisos"));
                AccionPersonal.AddWhen(new TValue("EX"), new TValue("Liquidación"));
                AccionPersonal.AddWhen(new TValue("IN"), new TValue("Incapacidad"));
                AccionPersonal.AddWhen(new TValue("TRA"), new TValue("Traslado"));
                AccionPersonal.AddWhen(new TValue("AM"), new TValue("Amonestación"));
                AccionPersonal.AddWhen(new TValue("SU"), new TValue("Suspención"));
                AccionPersonal.AddWhen(new TValue("OTR"), new TValue("Informativa"));
                AccionPersonal.AddWhen(new TValue("REC"), new TValue("Recargos"));
                AccionPersonal.AddWhen(new TValue("HNL"), new TValue("Rebajo de horas"));
                AccionPersonal.AddWhen(new TValue("CE"), new TValue("Cese Personal"));

                TJoin Join = new TJoin(TTipoJoin.Left, "RH_AccionPersonal", "AP");
                Join.Where(new TField("AP", "empresa"), OperadoresFiltros.Igual, new TField("E", "empresa"));
                Join.Where(new TField("AP", "empleado"), OperadoresFiltros.Igual, new TField("E", "empleado"));

                // Inner join to RH_Cese on company, employee and number. Because it is inner, only
                // single actions that have a matching RH_Cese row survive into the first half of
                // the union.
                TJoin Join2 = new TJoin(TTipoJoin.Inner, "RH_Cese", "CS");
                Join2.Where(new TField("AP", "Empresa"), OperadoresFiltros.Igual, new TField("CS", "Empresa"));
                Join2.Where(new TField("AP", "Empleado"), OperadoresFiltros.Igual, new TField("CS", "Empleado"));
                Join2.Where(new TField("AP", "Numero"), OperadoresFiltros.Igual, new TField("CS", "Numero"));

                Query.Selected(new TField("E", "Empleado"));
                Query.Selected(new TField("E", "Empresa"));
                // Builds "NomCompleto" as the trimmed first surname, second surname and name,
                // joined by single spaces, for example "Mora Solis Ana". The same expression is
                // used in the second query so the union column matches.
                Query.Selected(new TConcat(new TConcat(new TTrim(new TField("E", "Apellido1")), new TTrim(new TField("E", "Apellido2")), " "),
                    new TTrim(new TField("E", "Nombre")), "NomCompleto", " "));
                Query.Selected(new TField("AP", "Numero"));
                Query.Selected(new TField("AP", "Tipo"));
                Query.Selected(new TField("AP", "Fecha"));
                // The period comes from RH_Cese when present. `TIsNull` falls back to the action's
                // own Fecha, so a cese row with an empty Desde or Hasta still yields a usable date
                // instead of a null that `Field<DateTime>` would reject.
                Query.Selected(new TIsNull(new TField("CS", "Desde", "Desde"), new TField("AP", "Fecha"), "Desde"));
                Query.Selected(new TIsNull(new TField("CS", "Hasta", "Desde"), new TField("AP", "Fecha"), "Hasta"));
                Query.Selected(new TField("AP", "Comentario"));
                Query.Selected(AccionPersonal);
                // Tags rows from RH_AccionPersonal with "V"; the periodic half uses "N". The tag
                // is copied to `cols.Version`.
                Query.Selected(new TValue("V","Version"));

                Query.From(new TFrom("Pl_Empleados", "E"));
                Query.From(Join);
                Query.From(Join2);
                Query.Where(new TField("E", "Empresa"), OperadoresFiltros.Igual, new TValue(empresa_id));
                Query.Where(new TField("E", "Empleado"), OperadoresFiltros.Es_Nulo, null);
                Query.Where(new TField("AP", "Numero"), OperadoresFiltros.Es_Nulo, null);
                
                Query.Where(new TField("AP", "Fecha"), OperadoresFiltros.MayorOIgual, new TValue(string.Format("{0:yyyyMMdd}", Desde)));
                Query.Where(new TField("AP", "Fecha"), OperadoresFiltros.MenorOIgual, new TValue(string.Format("{0:yyyyMMdd}", Hasta)));
                Query.Where(new TField("AP", "Estado"), OperadoresFiltros.Igual, new TValue(estadoAP));
                Query.Where(new TField("E", "Estado"), OperadoresFiltros.Igual, new TValue(estadoEmp));
                // "TOD" is the value that disables the type filter. Any other value, including an
                // empty string, is used as an exact type code.
                if (pTipoAccion != "TOD")
                {
                    Query.Where(new TField("AP", "Tipo"), OperadoresFiltros.Igual, new TValue(pTipoAccion));
                }

                // Second half: periodic action headers under alias AP, left-joined to the employee
                // on company and employee.
                TJoin Join1 = new TJoin(TTipoJoin.Left, "RH_AccionPeriodicoEncabezado", "AP");
                Join1.Where(new TField("AP", "Empresa"), OperadoresFiltros.Igual, new TField("E", "Empresa"));
                Join1.Where(new TField("AP", "Empleado"), OperadoresFiltros.Igual, new TField("E", "Empleado"));

                // Detail rows are joined on company, employee and number. A header with several
                // details produces one output row per detail, and the status filter below is
                // applied on the detail's Estado, not the header's.
                TJoin Join2a = new TJoin(TTipoJoin.Left, "RH_AccionPeriodicoDetalle", "AD");
                Join2a.Where(new TField("AD", "Empresa"), OperadoresFiltros.Igual, new TField("AP", "Empresa"));
                Join2a.Where(new TField("AD", "Empleado"), OperadoresFiltros.Igual, new TField("AP", "Empleado"));
                Join2a.Where(new TField("AD", "Numero"), OperadoresFiltros.Igual, new TField("AP", "Numero"));

                TCase AccionPersonal1 = new TCase(new TField("AP", "TipoAccion"), new TValue("No Determinada"), "AccionPersonal");
                AccionPersonal1.AddWhen(new TValue("IC"), new TValue("Inclusión"));
                AccionPersonal1.AddWhen(new TValue("AU"), new TValue("Aumentos de Salario"));
                AccionPersonal1.AddWhen(new TValue("OC"), new TValue("Cambio de Puesto"));
                AccionPersonal1.AddWhen(new TValue("CA"), new TValue("Cambio de Categoria"));
                AccionPersonal1.AddWhen(new TValue("VA"), new TValue("Vacaciones"));
                AccionPersonal1.AddWhen(new TValue("PE"), new TValue("Permisos"));
                AccionPersonal1.AddWhen(new TValue("EX"), new TValue("Liquidación"));
                AccionPersonal1.AddWhen(new TValue("IN"), new TValue("Incapacidad"));
                AccionPersonal1.AddWhen(new TValue("TRA"), new TValue("Traslado"));
                AccionPersonal1.AddWhen(new TValue("AM"), new TValue("Amonestación"));
                AccionPersonal1.AddWhen(new TValue("SU"), new TValue("Suspención"));
                AccionPersonal1.AddWhen(new TValue("OTR"), new TValue("Informativa"));
                AccionPersonal1.AddWhen(new TValue("REC"), new TValue("Recargos"));
                AccionPersonal1.AddWhen(new TValue("HNL"), new TValue("Rebajo de horas"));
                AccionPersonal1.AddWhen(new TValue("CE"), new TValue("Cese Personal"));

                Query1.Selected(new TField("E", "Empleado"));
                Query1.Selected(new TField("E", "Empresa"));
                Query1.Selected(new TConcat(new TConcat(new TTrim(new TField("E", "Apellido1")), new TTrim(new TField("E", "Apellido2")), " "),
                    new TTrim(new TField("E", "Nombre")), "NomCompleto", " "));
                Query1.Selected(new TField("AP", "Numero"));
                // TipoAccion is aliased "Tipo" to line up with the first query's `AP.Tipo` column.
                // The header's own Desde and Hasta take the place of the RH_Cese period.
                Query1.Selected(new TField("AP", "TipoAccion", "Tipo"));
                Query1.Selected(new TField("AP", "Fecha"));
                Query1.Selected(new TField("AP", "Desde"));
                Query1.Selected(new TField("AP", "Hasta"));
                Query1.Selected(new TField("AP", "Comentario"));
                Query1.Selected(AccionPersonal1);
                Query1.Selected(new TValue("N", "Version"));

                Query1.From(new TFrom("Pl_Empleados", "E"));
                Query1.From(Join1);
                Query1.From(Join2a);                
                Query1.Where(new TField("E", "Empresa"), OperadoresFiltros.Igual, new TValue(empresa_id));
                Query1.Where(new TField("E", "Empleado"), OperadoresFiltros.Es_Nulo, null);
                Query1.Where(new TField("AP", "Numero"), OperadoresFiltros.Es_Nulo, null);

                Query1.Where(new TField("AP", "Fecha"), OperadoresFiltros.MayorOIgual, new TValue(string.Format("{0:yyyyMMdd}", Desde)));
                Query1.Where(new TField("AP", "Fecha"), OperadoresFiltros.MenorOIgual, new TValue(string.Format("{0:yyyyMMdd}", Hasta)));
                // For periodic actions `estadoAP` is matched against the detail row's status,
                // while for single actions it is matched against `AP.Estado` in the first query.
                Query1.Where(new TField("AD", "Estado"), OperadoresFiltros.Igual, new TValue(estadoAP));
                Query1.Where(new TField("E", "Estado"), OperadoresFiltros.Igual, new TValue(estadoEmp));
                if (pTipoAccion != "TOD")
                {
                    Query1.Where(new TField("AP", "TipoAccion"), OperadoresFiltros.Igual, new TValue(pTipoAccion));
                }
                // The sort is added to the second query object, ordering by full name, type and
                // date. The union receives it through `AddSql` after the query is fully built.
                Query1.OrdenBy("", "NomCompleto", TipoOrden.Ascendente);
                Query1.OrdenBy("AP", "Tipo", TipoOrden.Ascendente);
                Query1.OrdenBy("", "Fecha", TipoOrden.Ascendente);

                // Agregando las consultas a la Unión
                Union.AddSql(Query);
                Union.AddSql(Query1);
                // `Aplicar_Union_All` is set to false here, while `getAccionPersonal` leaves the
                // union with its default setting.
                Union.Aplicar_Union_All = false;

                if (Union.Open())
                {
                    if (Union.RowCount > 0)
                    {
                        for (int i = 0; i < Union.Data.Rows.Count; i++)
                        {
                            cols = new TRegAccionPersonal();
                            // Column names read here must exist in both union halves. "Empresa",
                            // "Empleado", "NomCompleto", "Numero", "Tipo", "Fecha", "Desde",
                            // "Hasta", "Comentario", "AccionPersonal" and "Version" are all
                            // selected by each query.
                            cols.Empresa = Union.Data.Rows[i].Field<int>("Empresa");
                            cols.Empleado_id = Union.Data.Rows[i].Field<int>("Empleado");
                            cols.NomCompleto = Union.Data.Rows[i].Field<string>("NomCompleto");
                            cols.Numero = Union.Data.Rows[i].Field<int>("Numero");
                            cols.Tipo = Union.Data.Rows[i].Field<string>("Tipo");
                            // `Tipo` and `Tipo_Accion` both get the raw code from the "Tipo"
                            // column. The readable label goes to `AccionPersonal` instead.
                            cols.Tipo_Accion = Union.Data.Rows[i].Field<string>("Tipo");
                            cols.Fecha = Union.Data.Rows[i].Field<DateTime>("Fecha").ToString("yyyy/MM/dd");
                            // Desde and Hasta are formatted like Fecha. A null in either, possible
                            // for a periodic header without dates, makes `Field<DateTime>` throw
                            // and ends the whole listing in the catch block.
                            cols.Desde = Union.Data.Rows[i].Field<DateTime>("Desde").ToString("yyyy/MM/dd");
                            cols.Hasta = Union.Data.Rows[i].Field<DateTime>("Hasta").ToString("yyyy/MM/dd");
                            cols.Comentario = Union.Data.Rows[i].Field<string>("Comentario");
                            cols.AccionPersonal = Union.Data.Rows[i].Field<string>("AccionPersonal");
                            cols.Version = Union.Data.Rows[i].Field<string>("Version");

                            Lista.Add(cols);
                        }
                    }
                    else
                    {
                        // An empty result is reported as a failure: one record with the message is
                        // published and false returned. Callers see that record in `ListaAcciones`
                        // rather than an empty list.
                        cols = new TRegAccionPersonal();
                        cols.MsgError = "No hay datos por mostrar";
                        Lista.Add(cols);
                        ListaAcciones = Lista;
                        return false;
                    }
                }
                else
                {
                    // Open failure: the union's error is published as the only record and false
                    // returned.
                    cols = new TRegAccionPersonal();
                    cols.MsgError = Union.MSG_Error;
                    Lista.Add(cols);
                    ListaAcciones = Lista;
                    return false;
                }

                if (Lista != null)
                {
                    ListaAcciones = Lista;
                    return true;
                }
                else
                {
                    return false;
                }
            }
            catch (Exception ex)
            {
                cols = new TRegAccionPersonal();
                cols.MsgError = ex.Message;
                Lista.Add(cols);
                ListaAcciones = Lista;
                return false;
            }
        }

        /// <summary>
        /// Returns, for one employee, the labels of the periodic actions whose Hasta is on or after
        /// `Fecha` and that have active ("A") detail rows. The query is grouped by header type and
        /// number, so one label comes back per periodic action. Only `AccionPersonal` is filled in
        /// each record. Like `getAccionPersonal`, an open failure produces a single error record
        /// but still returns true, and an exception returns false.
        /// </summary>
        public Boolean ConsultaAccionesPersonalPorEmpleado(int Empresa, int Empleado, DateTime Fecha)
        {
            List<TRegAccionPersonal> Lista = new List<TRegAccionPersonal>();
            try
            {
                TQuery Query = new TQuery(_Transaccion.Conexion);
                TCase AccionPersonal = new TCase(new TField("AP", "TipoAccion"), new TValue("No Determinada"), "AccionPersonal");
                AccionPersonal.AddWhen(new TValue("IC"), new TValue("Inclusión"));
                AccionPersonal.AddWhen(new TValue("AU"), new TValue("Aumentos de Salario"));
                AccionPersonal.AddWhen(new TValue("OC"), new TValue("Cambio de Puesto"));
                AccionPersonal.AddWhen(new TValue("CA"), new TValue("Cambio de Categoria"));
                // Vacations get a label built from the action number and the count of grouped
                // rows, with the separators as given. Header number 12 with 3 active detail rows
                // becomes "Vacaciones #12(3)". The same pattern is used for PE, IN and SU. The
                // count is the number of joined detail rows that passed the filters, since the
                // header is grouped but its details are not.
                AccionPersonal.AddWhen(new TValue("VA"), new TConcat(new TConcat(new TConcat(new TConcat(new TValue("Vacaciones"), new TCast(new TField("AP", "Numero"), TypeField.Varchar), " #"), new TValue("("), ""),
                    new TCast(new TCount(new TField("AP", "TipoAccion")), TypeField.Varchar), ""), new TValue(")"), ""));
                AccionPersonal.AddWhen(new TValue("PE"), new TConcat(new TConcat(new TConcat(new TConcat(new TValue("Permiso"), new TCast(new TField("AP", "Numero"), TypeField.Varchar), " #"), new TValue("("), ""),
                    new TCast(new TCount(new TField("AP", "TipoAccion")), TypeField.Varchar), ""), new TValue(")"), ""));
                AccionPersonal.AddWhen(new TValue("EX"), new TValue("Liquidación"));
                AccionPersonal.AddWhen(new TValue("IN"), new TConcat(new TConcat(new TConcat(new TConcat(new TValue("Incapacidad"), new TCast(new TField("AP", "Numero"), TypeField.Varchar), " #"), new TValue("("), ""),
                    new TCast(new TCount(new TField("AP", "TipoAccion")), TypeField.Varchar), ""), new TValue(")"), ""));
                AccionPersonal.AddWhen(new TValue("TRA"), new TValue("Traslado"));
                AccionPersonal.AddWhen(new TValue("AM"), new TValue("Amonestación"));
                AccionPersonal.AddWhen(new TValue("SU"), new TConcat(new TConcat(new TConcat(new TConcat(new TValue("Suspención"), new TCast(new TField("AP", "Numero"), TypeField.Varchar), " #"), new TValue("("), ""),
                    new TCast(new TCount(new TField("AP", "TipoAccion")), TypeField.Varchar), ""), new TValue(")"), ""));
                AccionPersonal.AddWhen(new TValue("OTR"), new TValue("Informativa"));
                AccionPersonal.AddWhen(new TValue("REC"), new TValue("Recargos"));
                AccionPersonal.AddWhen(new TValue("HNL"), new TValue("Rebajo de horas"));
                AccionPersonal.AddWhen(new TValue("CE"), new TValue("Cese Personal"));

                TJoin Join = new TJoin(TTipoJoin.Left, "RH_AccionPeriodicoEncabezado", "AP");
                Join.Where(new TField("AP", "Empresa"), OperadoresFiltros.Igual, new TField("I", "Empresa"));
                Join.Where(new TField("AP", "Empleado"), OperadoresFiltros.Igual, new TField("I", "Empleado"));

                // Each header is joined to its details on company, employee and number. These
                // detail rows are what `TCount` counts in the labels above.
                TJoin Join1 = new TJoin(TTipoJoin.Left, "RH_AccionPeriodicoDetalle", "AD");
                Join1.Where(new TField("AD", "Empresa"), OperadoresFiltros.Igual, new TField("AP", "Empresa"));
                Join1.Where(new TField("AD", "Empleado"), OperadoresFiltros.Igual, new TField("AP", "Empleado"));
                Join1.Where(new TField("AD", "Numero"), OperadoresFiltros.Igual, new TField("AP", "Numero"));

                Query.Selected(AccionPersonal);
                Query.From(new TFrom("Pl_Empleados", "I"));
                Query.From(Join);
                Query.From(Join1);
                Query.Where(new TField("I", "Empresa"), OperadoresFiltros.Igual, new TValue(Empresa));
                Query.Where(new TField("I", "Empleado"), OperadoresFiltros.Igual, new TValue(Empleado));
                Query.Where(new TField("AP", "Numero"), OperadoresFiltros.Es_Nulo, null);
                // Keeps periods that end on or after the given date. `Fecha` is formatted as eight
                // digits, year then month then day, without separators, so the comparison does not
                // depend on the thread culture.
                Query.Where(new TField("AP", "Hasta"), OperadoresFiltros.MayorOIgual, new TValue(Fecha.ToString("yyyyMMdd")));
                // Only detail rows with status "A" are joined into the count. A header whose
                // details are all in another status does not appear at all.
                Query.Where(new TField("AD", "Estado"), OperadoresFiltros.Igual, new TValue("A"));

                // Grouping by both type and number is what makes the CASE produce one row per
                // periodic action. It is also what lets the label use `AP.Numero` alongside the
                // aggregate count.
                Query.GroupBy("AP", "TipoAccion");
                Query.GroupBy("AP", "Numero");

                if (Query.Open())
                {
                    if (Query.RowCount > 0)
                    {
                        for (int i = 0; i < Query.Data.Rows.Count; i++)
                        {
                            cols = new TRegAccionPersonal();
                            // Each record only carries the label; key fields such as Numero or
                            // Empresa are left at their defaults.
                            cols.AccionPersonal = Query.Data.Rows[i].Field<string>("AccionPersonal");
                            Lista.Add(cols);
                        }
                    }
                    else
                    {
                    }
                }
                else
                {
                    // The open error is returned as a list entry. Execution then falls through to
                    // the success branch below and the method returns true.
                    cols = new TRegAccionPersonal();
                    cols.MsgError = Query.MSG_Error;
                    Lista.Add(cols);
                }

                if (Lista != null)
                {
                    ListaAcciones = Lista;
                    return true;
                }
                else
                {
                    return false;
                }
            }
            catch (Exception ex)
            {
                cols = new TRegAccionPersonal();
                cols.MsgError = ex.Message;
                Lista.Add(cols);
                ListaAcciones = Lista;
                return false;
            }
        }

        /// <summary>
        /// Lists a company's single actions whose type is in the set described by `Tipo`, dated in
        /// the given month and year, with the given status. Returns true and sets `ListaAcciones`
        /// whenever no exception occurs, including when the query fails to open, in which case the
        /// list is empty and no error text is kept. On an exception it returns false and leaves
        /// `ListaAcciones` as it was.
        /// </summary>
        public Boolean getAccionPersonalPorTipo(int empresa_id, string Tipo, int Mes, int Ano, char Estado)
        {
            List<TRegAccionPersonal> Lista = new List<TRegAccionPersonal>();
            Boolean resultado = false;
            try
            {
                TQuery Query = new TQuery(_Transaccion.Conexion);

                Query.Selected(new TField("AP", "Empleado"));
                Query.Selected(new TField("AP", "Numero"));
                Query.Selected(new TField("AP", "Tipo"));
                Query.Selected(new TField("AP", "Comentario"));
                Query.Selected(new TField("AP", "Estado"));
                Query.Selected(new TField("AP", "Fecha"));

                Query.From(new TFrom("RH_AccionPersonal", "AP"));
                Query.Where(new TField("AP", "Empresa"), OperadoresFiltros.Igual, new TValue(empresa_id));
                // `Tipo` is handed to `TConjunto` as one string and used with the `En` operator,
                // so the caller passes the set of codes in whatever textual form `TConjunto`
                // expects, not a single code.
                Query.Where(new TField("AP", "Tipo"), OperadoresFiltros.En, new TConjunto(Tipo));
                // The month and year filters are written as raw SQL function calls with an empty
                // table alias, so they reference the unqualified Fecha column of
                // RH_AccionPersonal. Mes 3 and Ano 2024 would keep only rows whose Fecha falls in
                // March of that year.
                Query.Where(new TField("", "Month(Fecha)"), OperadoresFiltros.Igual, new TValue(Mes));
                Query.Where(new TField("", "Year(Fecha)"), OperadoresFiltros.Igual, new TValue(Ano));
                // The status arrives as a `char` and is sent as a one-character string, for
                // example 'A' becomes "A".
                Query.Where(new TField("AP", "Estado"), OperadoresFiltros.Igual, new TValue(Estado.ToString()));

                if (Query.Open())
                {
                    if (Query.RowCount > 0)
                    {
                        for (int i = 0; i < Query.Data.Rows.Count; i++)
                        {
                            cols = new TRegAccionPersonal();
                            cols.Numero = Query.Data.Rows[i].Field<Int32>("Numero");
                            cols.Empleado_id = Query.Data.Rows[i].Field<Int32>("Empleado");
                            cols.Tipo_Accion = Query.Data.Rows[i].Field<string>("Tipo");
                            cols.Fecha = Query.Data.Rows[i].Field<DateTime>("Fecha").ToString("yyyy/MM/dd");
                            cols.Estado = Query.Data.Rows[i].Field<string>("Estado");
                            cols.Comentario = Query.Data.Rows[i].Field<string>("Comentario");
                            Lista.Add(cols);
                        }
                    }
                    else
                    {

                    }
                }
                else
                {

                }
                // Reached both after rows were read and after a failed open. Either way the list
                // is published and the method reports success.
                ListaAcciones = Lista;
                resultado = true;
            }
            catch (Exception)
            {
                // The exception text is discarded. Neither `MsgError` nor `ListaAcciones` is
                // updated on this path.
                resultado = false;
            }

            return resultado;
        }

        /// <summary>
        /// Lists one employee's single actions of any type in the given month and year that have
        /// status "A". It uses the same row mapping and the same success and failure rules as
        /// `getAccionPersonalPorTipo`: true whenever no exception occurs (empty list if the open
        /// fails), false on an exception with `ListaAcciones` untouched.
        /// </summary>
        public Boolean consultarIncapacidad(int empresa_id, int Empleado, int Mes, int Ano)
        {
            List<TRegAccionPersonal> Lista = new List<TRegAccionPersonal>();
            Boolean result = false;
            try
            {
                TQuery Query = new TQuery(_Transaccion.Conexion);

                Query.Selected(new TField("AP", "Empleado"));
                Query.Selected(new TField("AP", "Numero"));
                Query.Selected(new TField("AP", "Tipo"));
                Query.Selected(new TField("AP", "Comentario"));
                Query.Selected(new TField("AP", "Estado"));
                Query.Selected(new TField("AP", "Fecha"));

                Query.From(new TFrom("RH_AccionPersonal", "AP"));
                Query.Where(new TField("AP", "Empresa"), OperadoresFiltros.Igual, new TValue(empresa_id));
                Query.Where(new TField("AP", "Empleado"), OperadoresFiltros.Igual, new TValue(Empleado));
                Query.Where(new TField("", "Month(Fecha)"), OperadoresFiltros.Igual, new TValue(Mes));
                Query.Where(new TField("", "Year(Fecha)"), OperadoresFiltros.Igual, new TValue(Ano));
                // The status is passed as the `char` 'A' here, whereas the other methods pass a
                // one-character string.
                Query.Where(new TField("AP", "Estado"), OperadoresFiltros.Igual, new TValue('A'));

                if (Query.Open())
                {
                    if (Query.RowCount > 0)
                    {
                        for (int i = 0; i < Query.Data.Rows.Count; i++)
                        {
                            cols = new TRegAccionPersonal();
                            cols.Numero = Query.Data.Rows[i].Field<Int32>("Numero");
                            cols.Empleado_id = Query.Data.Rows[i].Field<Int32>("Empleado");
                            cols.Tipo_Accion = Query.Data.Rows[i].Field<string>("Tipo");
                            cols.Fecha = Query.Data.Rows[i].Field<DateTime>("Fecha").ToString("yyyy/MM/dd");
                            cols.Estado = Query.Data.Rows[i].Field<string>("Estado");
                            cols.Comentario = Query.Data.Rows[i].Field<string>("Comentario");
                            Lista.Add(cols);
                        }
                    }
                    else
                    {

                    }
                }
                else
                {

                }
                // Published whether or not the query opened, so an empty list can mean either no
                // matching rows or a failed query.
                ListaAcciones = Lista;
                result = true;
            }
            catch (Exception)
            {
                result = false;
            }

            return result;
        }

        /// <summary>
        /// Lists one employee's actions of type "CE" whose status is not "N". It follows the same
        /// pattern as the two methods above: true with the list whenever no exception occurs,
        /// including an empty list after a failed open. On an exception it returns false and keeps
        /// the previous `ListaAcciones`.
        /// </summary>
        public Boolean consultarCese(int empresa_id, int Empleado)
        {
            List<TRegAccionPersonal> Lista = new List<TRegAccionPersonal>();
            Boolean result = false;
            try
            {
                TQuery Query = new TQuery(_Transaccion.Conexion);

                Query.Selected(new TField("AP", "Empleado"));
                Query.Selected(new TField("AP", "Numero"));
                Query.Selected(new TField("AP", "Tipo"));
                Query.Selected(new TField("AP", "Comentario"));
                Query.Selected(new TField("AP", "Estado"));
                Query.Selected(new TField("AP", "Fecha"));

                Query.From(new TFrom("RH_AccionPersonal", "AP"));
                Query.Where(new TField("AP", "Empresa"), OperadoresFiltros.Igual, new TValue(empresa_id));
                Query.Where(new TField("AP", "Empleado"), OperadoresFiltros.Igual, new TValue(Empleado));
                // Excludes status "N" instead of requiring "A", so any other status is still
                // returned.
                Query.Where(new TField("AP", "Estado"), OperadoresFiltros.Diferente, new TValue("N"));
                Query.Where(new TField("AP", "Tipo"), OperadoresFiltros.Igual, new TValue("CE"));

                if (Query.Open())
                {
                    if (Query.RowCount > 0)
                    {
                        for (int i = 0; i < Query.Data.Rows.Count; i++)
                        {
                            cols = new TRegAccionPersonal();
                            cols.Numero = Query.Data.Rows[i].Field<Int32>("Numero");
                            cols.Empleado_id = Query.Data.Rows[i].Field<Int32>("Empleado");
                            cols.Tipo_Accion = Query.Data.Rows[i].Field<string>("Tipo");
                            cols.Fecha = Query.Data.Rows[i].Field<DateTime>("Fecha").ToString("yyyy/MM/dd");
                            cols.Estado = Query.Data.Rows[i].Field<string>("Estado");
                            cols.Comentario = Query.Data.Rows[i].Field<string>("Comentario");
                            Lista.Add(cols);
                        }
                    }
                    else
                    {

                    }
                }
                else
                {

                }
                // An empty list after this call means either no cese action or a query that failed
                // to open. `MsgError` is not set in either case.
                ListaAcciones = Lista;
                result = true;
            }
            catch (Exception)
            {
                result = false;
            }

            return result;
        }

        /// <summary>
        /// Lists a company's active ("A") single actions whose type is in the `Tipo` set, with each
        /// employee's full name. Results are newest first, then by name. Returns false with a
        /// one-record message list when nothing matches. Returns false with `MsgError` set (and
        /// `ListaAcciones` untouched) when the query fails to open. Returns false with no message
        /// on an exception.
        /// </summary>
        public Boolean ConsultaAccionPersonalPorEmpresaYTipo(int empresa_id, string Tipo)
        {
            List<TRegAccionPersonal> Lista = new List<TRegAccionPersonal>();
            Boolean result = false;
            try
            {
                // The employee table is joined to the actions (not the other way round) so every
                // action row is kept even when no employee matches, in which case NomCompleto
                // comes back null.
                TJoin Join = new TJoin(TTipoJoin.Left, "Pl_Empleados", "B");
                Join.Where(new TField("B", "Empresa"), OperadoresFiltros.Igual, new TField("A", "Empresa"));
                Join.Where(new TField("B", "Empleado"), OperadoresFiltros.Igual, new TField("A", "Empleado"));

                TQuery Query = new TQuery(_Transaccion.Conexion);
                Query.Selected(new TConcat(new TConcat(new TTrim(new TField("B", "Apellido1")), new TTrim(new TField("B", "Apellido2")), " "),
                    new TTrim(new TField("B", "Nombre")), "NomCompleto", " "));
                Query.Selected(new TField("A", "Empresa"));
                Query.Selected(new TField("A", "Empleado"));
                Query.Selected(new TField("A", "Numero"));
                Query.Selected(new TField("A", "Tipo"));
                Query.Selected(new TField("A", "Fecha"));
                Query.Selected(new TField("A", "Comentario"));
                Query.Selected(new TField("A", "Estado"));
                Query.Selected(new TField("A", "TipoAccionInformativa"));
                
                Query.From(new TFrom("RH_AccionPersonal", "A"));
                Query.From(Join);
                Query.Where(new TField("A", "Empresa"), OperadoresFiltros.Igual, new TValue(empresa_id));
                // As in `getAccionPersonalPorTipo`, `Tipo` is a set expression for the `En`
                // operator and may hold several codes.
                Query.Where(new TField("A", "Tipo"), OperadoresFiltros.En, new TConjunto(Tipo));
                Query.Where(new TField("B", "Empleado"), OperadoresFiltros.Es_Nulo, null);
                Query.Where(new TField("A", "Numero"), OperadoresFiltros.Es_Nulo, null);
                Query.Where(new TField("A", "Estado"), OperadoresFiltros.Igual, new TValue("A"));

                // Orders first by date descending, then by the computed NomCompleto alias, so
                // actions on the same date are listed alphabetically by person.
                Query.OrdenBy(new TField("A", "Fecha"), TipoOrden.Descendente);
                Query.OrdenBy(new TField("NomCompleto"), TipoOrden.Ascendente);

                if(Query.Open())
                {
                    if(Query.RowCount > 0)
                    {
                        for (int i = 0; i < Query.Data.Rows.Count; i++)
                        {
                            cols = new TRegAccionPersonal();
                            cols.Empresa = Query.Data.Rows[i].Field<Int32>("Empresa");
                            cols.Empleado_id = Query.Data.Rows[i].Field<Int32>("Empleado");
                            cols.Numero = Query.Data.Rows[i].Field<Int32>("Numero");
                            cols.Tipo_Accion = Query.Data.Rows[i].Field<string>("Tipo");
                            cols.Fecha = Query.Data.Rows[i].Field<DateTime>("Fecha").ToString("yyyy/MM/dd");
                            cols.Estado = Query.Data.Rows[i].Field<string>("Estado");
                            cols.Comentario = Query.Data.Rows[i].Field<string>("Comentario");
                            // TipoAccionInformativa is read as a non-nullable int. A null in that
                            // column makes `Field<Int32>` throw and the catch returns false.
                            cols.TipoAccionInformativa = Query.Data.Rows[i].Field<Int32>("TipoAccionInformativa");
                            cols.NomCompleto = Query.Data.Rows[i].Field<string>("NomCompleto");
                            Lista.Add(cols);
                        }
                    }
                    else
                    {
                        // No matches: the message goes into a record in the list rather than into
                        // `MsgError`, and false is returned.
                        cols = new TRegAccionPersonal();
                        cols.MsgError = "No hay datos por mostrar";
                        Lista.Add(cols);
                        ListaAcciones = Lista;
                        return false;
                    }
                }
                else
                {
                    // Open failure: here, unlike the no-rows case, the message goes to the
                    // class-level `MsgError` and the list is left as it was.
                    MsgError = Query.MSG_Error;
                    return false;
                }

                ListaAcciones = Lista;
                result = true;
            }
            catch (Exception)
            {
                result = false;
            }

            return result;
        }

        /// <summary>
        /// Loads one action by the key already held in `cols` (Empresa, Empleado_id, Numero) and
        /// replaces `cols` with a fresh record filled from the first matching row. Call it after
        /// setting those three fields and before editing and saving with `Modificar`. On any
        /// failure it logs through `Metodos.Save_Msg`, sets `MsgError`, returns false and leaves
        /// `cols` as it was.
        /// </summary>
        public Boolean ListKey()
        {

            try
            {
                TQuery Query = new TQuery(_Transaccion.Conexion);
                Query.Selected(new TField("A", "Empresa"));
                Query.Selected(new TField("A", "Empleado"));
                Query.Selected(new TField("A", "Numero"));
                Query.Selected(new TField("A", "Tipo"));
                Query.Selected(new TField("A", "Fecha"));
                Query.Selected(new TField("A", "Comentario"));
                Query.Selected(new TField("A", "Estado"));
                Query.Selected(new TField("A", "TipoAccionInformativa"));

                Query.From(new TFrom("RH_AccionPersonal", "A"));
                // The key values come from the current `cols`; a record left at its defaults
                // queries for key 0, 0, 0.
                Query.Where(new TField("A", "Empresa"), OperadoresFiltros.Igual, new TValue(cols.Empresa));
                Query.Where(new TField("A", "Empleado"), OperadoresFiltros.Igual, new TValue(cols.Empleado_id));
                Query.Where(new TField("A", "Numero"), OperadoresFiltros.Igual, new TValue(cols.Numero));

                if (Query.Open())
                {
                    if (Query.RowCount > 0)
                    {
                        // `Clear` from the base class runs before `cols` is rebuilt. A new record
                        // is then created, so fields not read below, such as `Usuario_Modifica` or
                        // `NomCompleto`, are reset to their defaults.
                        Clear();
                        cols = new TRegAccionPersonal();
                        cols.Empresa = Query.Data.Rows[0].Field<int>("Empresa");
                        cols.Empleado_id = Query.Data.Rows[0].Field<int>("Empleado");
                        cols.Numero = Query.Data.Rows[0].Field<int>("Numero");
                        cols.Tipo_Accion = Query.Data.Rows[0].Field<string>("Tipo");
                        // The raw type code is copied into both `Tipo` and `Tipo_Accion`. This
                        // keeps `Modificar`, which writes `cols.Tipo`, consistent with what was
                        // loaded.
                        cols.Tipo = Query.Data.Rows[0].Field<string>("Tipo");
                        cols.Fecha = Query.Data.Rows[0].Field<DateTime>("Fecha").ToString("yyyy/MM/dd");
                        cols.Estado = Query.Data.Rows[0].Field<string>("Estado");
                        cols.Comentario = Query.Data.Rows[0].Field<string>("Comentario");
                        cols.TipoAccionInformativa = Query.Data.Rows[0].Field<int>("TipoAccionInformativa");
                        return true;
                    }
                    else
                    {
                        // The "not found" text is logged, but `MsgError` receives the query's own
                        // error string, which after a successful open may not describe the missing
                        // record.
                        Metodos.Save_Msg(this, "No se encontró el registro", "ListKey");
                        MsgError = Query.MSG_Error;
                        return false;
                    }
                }
                else
                {
                    Metodos.Save_Msg(this, Query.MSG_Error, "ListKey");
                    MsgError = Query.MSG_Error;
                    return false;
                }
            }
            catch (Exception Ex1)
            {
                Metodos.Save_Msg(this, Ex1.Message, "ListKey");
                MsgError = Ex1.Message;
                return false;
            }
        }

        /// <summary>
        /// Writes the editable fields of `cols` back to the RH_AccionPersonal row matching its
        /// Empresa, Empleado_id and Numero, stamping the modifying user and the database's current
        /// date. `cols.Fecha` is sent as the string it holds (the "yyyy/MM/dd" text after
        /// `ListKey`), so its conversion is left to the database. Returns false and sets `MsgError`
        /// when the update fails or throws.
        /// </summary>
        public Boolean Modificar()
        {
            try
            {
                Boolean resultado = true;
                TUpdate Update = new TUpdate(_Transaccion.Conexion);
                Update.Table = "RH_AccionPersonal";
                // The updated type comes from `cols.Tipo`, not `Tipo_Accion`. A record loaded by
                // `ListKey` has both set to the same code.
                Update.SetValue("Tipo", new TValue(cols.Tipo));
                Update.SetValue("Fecha", new TValue(cols.Fecha));
                Update.SetValue("Comentario", new TValue(cols.Comentario));
                Update.SetValue("Estado", new TValue(cols.Estado));
                Update.SetValue("TipoAccionInformativa", new TValue(cols.TipoAccionInformativa));
                Update.SetValue("Usuario_Modifica", new TValue(cols.Usuario_Modifica));
                // The timestamp is generated by the database through `TGetDate` rather than taken
                // from the client clock.
                Update.SetValue("Usuario_Fecha_Actualiza", new TGetDate());
                // The three key fields select the row. If they match no row, the update is not
                // treated as a failure here, since only the result of `Execute` is checked.
                Update.Where(new TField("Empresa"), OperadoresFiltros.Igual, new TValue(cols.Empresa));
                Update.Where(new TField("Empleado"), OperadoresFiltros.Igual, new TValue(cols.Empleado_id));
                Update.Where(new TField("Numero"), OperadoresFiltros.Igual, new TValue(cols.Numero));

                // The update's error text is both logged under "Modificar" and kept in `MsgError`
                // for the caller.
                if (!Update.Execute())
                {
                    Metodos.Save_Msg(this, Update.MSG_Error, "Modificar");
                    MsgError = Update.MSG_Error;
                    resultado = false;
                }
                return resultado;
            }
            catch (Exception Ex)
            {
                Metodos.Save_Msg(this, Ex.Message, "Modificar");
                MsgError = Ex.Message;
                return false;
            }
        }

        /// <summary>
        /// Changes only the status of the action keyed by `cols` to whatever `cols.Estado` holds,
        /// plus the user and timestamp. The caller sets the status value; this method does not
        /// choose one. Other fields are left untouched. Returns false with `MsgError` set on
        /// failure.
        /// </summary>
        public Boolean Anular()
        {
            try
            {
                Boolean resultado = true;
                TUpdate Update = new TUpdate(_Transaccion.Conexion);
                Update.Table = "RH_AccionPersonal";
                // The new status is taken from `cols` as is, so the caller must assign it before
                // calling.
                Update.SetValue("Estado", new TValue(cols.Estado));
                Update.SetValue("Usuario_Modifica", new TValue(cols.Usuario_Modifica));
                Update.SetValue("Usuario_Fecha_Actualiza", new TGetDate());
                Update.Where(new TField("Empresa"), OperadoresFiltros.Igual, new TValue(cols.Empresa));
                Update.Where(new TField("Empleado"), OperadoresFiltros.Igual, new TValue(cols.Empleado_id));
                Update.Where(new TField("Numero"), OperadoresFiltros.Igual, new TValue(cols.Numero));

                if (!Update.Execute())
                {
                    Metodos.Save_Msg(this, Update.MSG_Error, "Anular");
                    MsgError = Update.MSG_Error;
                    resultado = false;
                }
                return resultado;
            }
            catch (Exception Ex)
            {
                Metodos.Save_Msg(this, Ex.Message, "Anular");
                MsgError = Ex.Message;
                return false;
            }
        }

        /// <summary>
        /// Writes `cols.Estado` plus the user and timestamp to the action keyed by `cols`, the same
        /// statement as `Anular`. Its failures are logged under the name "Modificar".
        /// </summary>
        public Boolean ActualizarEstado()
        {
            try
            {
                Boolean resultado = true;
                TUpdate Update = new TUpdate(_Transaccion.Conexion);
                Update.Table = "RH_AccionPersonal";
                Update.SetValue("Estado", new TValue(cols.Estado));
                Update.SetValue("Usuario_Modifica", new TValue(cols.Usuario_Modifica));
                Update.SetValue("Usuario_Fecha_Actualiza", new TGetDate());
                Update.Where(new TField("Empresa"), OperadoresFiltros.Igual, new TValue(cols.Empresa));
                Update.Where(new TField("Empleado"), OperadoresFiltros.Igual, new TValue(cols.Empleado_id));
                Update.Where(new TField("Numero"), OperadoresFiltros.Igual, new TValue(cols.Numero));

                if (!Update.Execute())
                {
                    Metodos.Save_Msg(this, Update.MSG_Error, "Modificar");
                    MsgError = Update.MSG_Error;
                    resultado = false;
                }
                return resultado;
            }
            catch (Exception Ex)
            {
                Metodos.Save_Msg(this, Ex.Message, "Modificar");
                MsgError = Ex.Message;
                return false;
            }
        }

        /// <summary>
        /// Inserts `cols` as a new action. First it takes a fresh number from `Next_Identity`, and
        /// that number overwrites any `cols.Numero` the caller set, so after a successful call
        /// `cols.Numero` holds the key of the inserted row. Returns false, logging and setting
        /// `MsgError`, when numbering fails, the insert fails or an exception occurs.
        /// </summary>
        public Boolean Guardar()
        {
            try
            {
                Boolean resultado = true;
                TInsert Insert = new TInsert(_Transaccion.Conexion);
                // Next_Identity returns -1 when it fails; the save stops there with MsgError set.
                cols.Numero = Next_Identity();
                if (cols.Numero == -1)
                {
                    Metodos.Save_Msg(this, MsgError, "Guardar");
                    return false;
                }

                // All columns, including the three key fields, come from `cols`. `Empresa` and
                // `Empleado_id` must be set by the caller.
                Insert.Table = "RH_AccionPersonal";
                Insert.Into("Empresa", new TValue(cols.Empresa));
                Insert.Into("Empleado", new TValue(cols.Empleado_id));
                Insert.Into("Numero", new TValue(cols.Numero));
                Insert.Into("Tipo", new TValue(cols.Tipo));
                // Fecha is inserted as the string held in `cols.Fecha`, so its format must be one
                // the database accepts for that column.
                Insert.Into("Fecha", new TValue(cols.Fecha));
                Insert.Into("Comentario", new TValue(cols.Comentario));
                Insert.Into("Estado", new TValue(cols.Estado));
                Insert.Into("TipoAccionInformativa", new TValue(cols.TipoAccionInformativa));
                Insert.Into("Usuario_Modifica", new TValue(cols.Usuario_Modifica));
                // The database supplies the timestamp, as in the update methods.
                Insert.Into("Usuario_Fecha_Actualiza", new TGetDate());

                if (!Insert.Execute())
                {
                    Metodos.Save_Msg(this, Insert.MSG_Error, "Guardar");
                    MsgError = Insert.MSG_Error;
                    resultado = false;
                }
                return resultado;
            }
            catch (Exception Ex)
            {
                Metodos.Save_Msg(this, Ex.Message, "Guardar");
                MsgError = Ex.Message;
                return false;
            }
        }

        /// <summary>
        /// Deletes the RH_AccionPersonal row matching the key in `cols` (Empresa, Empleado_id,
        /// Numero). It does not touch the periodic tables or RH_Cese rows that the queries above
        /// join to it. Returns false with `MsgError` set and the message logged when the delete
        /// fails or throws.
        /// </summary>
        public Boolean Eliminar()
        {
            try
            {
                Boolean resultado = true;
                TDelete Eliminar = new TDelete(_Transaccion.Conexion);
                Eliminar.Table = "RH_AccionPersonal";
                Eliminar.Where(new TField("Empresa"), OperadoresFiltros.Igual, new TValue(cols.Empresa));
                Eliminar.Where(new TField("Empleado"), OperadoresFiltros.Igual, new TValue(cols.Empleado_id));
                Eliminar.Where(new TField("Numero"), OperadoresFiltros.Igual, new TValue(cols.Numero));

                if (!Eliminar.Execute())
                {
                    Metodos.Save_Msg(this, Eliminar.MSG_Error, "Eliminar");
                    MsgError = Eliminar.MSG_Error;
                    resultado = false;
                }
                return resultado;
            }
            catch (Exception Ex)
            {
                Metodos.Save_Msg(this, Ex.Message, "Eliminar");
                MsgError = Ex.Message;
                return false;
            }
        }

        /// <summary>
        /// Obtains the next action number from stored procedure PL_ConsecutivoWeb, called with
        /// 999999 and "AccionP" as input parameters. The result is read from the first column of
        /// the first row returned. Returns -1 with `MsgError` set on any failure, which is how
        /// `Guardar` detects it.
        /// </summary>
        public int Next_Identity()
        {
            try
            {
                int Resultado = -1;
                TStoreProcedure Query = new TStoreProcedure(_Transaccion.Conexion);
                // `ResultData` is enabled so the procedure's result set is available in
                // `Query.Data` after `Execute`.
                Query.ResultData = true;
                Query.SpName = "PL_ConsecutivoWeb";
                Query.Param(new TValue(999999), TTipoParamSP.Input);
                Query.Param(new TValue("AccionP"), TTipoParamSP.Input);

                if (Query.Execute())
                {
                    // The result table is renamed "Consecutivo" and kept in the inherited `_Data`
                    // data set. Any earlier copy is removed first because
                    // `DataTableCollection.Add` throws when a table with the same name already
                    // exists.
                    Query.Data.TableName = "Consecutivo";
                    if (_Data.Tables.Contains(Query.Data.TableName))
                    {
                        _Data.Tables.Remove(Query.Data.TableName);
                    }
                    _Data.Tables.Add(Query.Data);
                    // The first column of the first row is read as a non-nullable int. An empty
                    // result throws on `Rows[0]`, and a null value throws in `Field<int>`; both
                    // end in the catch and return -1.
                    Resultado = Query.Data.Rows[0].Field<int>(0);
                }
                else
                {
                    // The procedure's error is kept in `MsgError` so that `Guardar` can log it
                    // when it sees -1.
                    MsgError = Query.MSG_Error;
                    Resultado = -1;
                }
                return Resultado;
            }
            catch (Exception Ex)
            {
                MsgError = Ex.Message;
                return -1;
            }
        }
    }
}
