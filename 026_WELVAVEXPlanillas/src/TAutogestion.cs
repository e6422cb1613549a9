/*
 * Reads and writes employee self-service requests (rows of RH_Autogestion and
 * RH_Autogestion_Jefe), their approval trail and the employee's locations. Each method builds a
 * query, procedure or statement object on _Transaccion.Conexion and runs it at once. Read methods
 * turn each DataRow into a record, mostly through LlenaRegistro, which also runs
 * ConsultaDiasVacacionesRH for every row, so each mapped request costs one extra query. Methods
 * that return lists report failure as a single element with MsgError set, while boolean methods
 * set the inherited MsgError. ListKey fills the shared cols record, and Modificar_Estado takes its
 * filters and new state from cols, so cols must be loaded and its Gestion_Estado set before the
 * update.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using WELVAVEX.AccesoTablas;
using WELVAVEX.AccesoDatos;

namespace WELVAVEX.Planillas
{
    /// <summary>
    /// Each instance works through the inherited _Transaccion. The nested ConsultaDiasVacacionesRH
    /// queries that LlenaRegistro issues use that same connection while the outer result already
    /// sits in query.Data.
    /// </summary>
    public class TAutogestion : TManagerTable
    {
        /// <summary>
        /// Record shared between calls. ListKey fills it in place, and Modificar_Estado reads
        /// Empresa, Empleado, Gestion_id, Gestion_Tipo and Gestion_Estado from it.
        /// </summary>
        public TRegAutogestion cols { get; set; }

        /// <summary>
        /// Passes the connection to TManagerTable and creates cols as an empty record, so cols
        /// isn't null before the first ListKey.
        /// </summary>
        public TAutogestion(Acceso_Generico pconexion) : base(pconexion)
        {
            cols = new TRegAutogestion();
        }

        /// <summary>
        /// Lists every location assigned to one employee in PL_Empleados_Ubicacion, each with a
        /// composite id and a readable name. The four left joins keep a location row even when a
        /// catalogue row is missing, and the matching description is then null. No rows gives an
        /// empty list and a failure gives one element with MsgError, so callers must check MsgError
        /// rather than Count.
        /// </summary>
        public List<TRegUbicaciones> List_Ubicaciones(int pEmpresa, int pEmpleado)
        {
            List<TRegUbicaciones> list = new List<TRegUbicaciones>();
            TRegUbicaciones item;
            try
            {
                // Areas match on Id alone. Each lower level must also match Empresa and every
                // level above it, so an office is found only under the exact area, department and
                // section stored on the location.
                TJoin Area = new TJoin(TTipoJoin.Left, "pl_areas", "AR");
                Area.Where(new TField("A", "Area"), OperadoresFiltros.Igual, new TField("AR", "Id"));

                TJoin Depto = new TJoin(TTipoJoin.Left, "pl_departamentos", "DE");
                Depto.Where(new TField("A", "Empresa"), OperadoresFiltros.Igual, new TField("DE", "Empresa"));
                Depto.Where(new TField("A", "Area"), OperadoresFiltros.Igual, new TField("DE", "Area"));
                Depto.Where(new TField("A", "Depto"), OperadoresFiltros.Igual, new TField("DE", "Id"));

                TJoin Seccion = new TJoin(TTipoJoin.Left, "pl_secciones", "SE");
                Seccion.Where(new TField("A", "Empresa"), OperadoresFiltros.Igual, new TField("SE", "Empresa"));
                Seccion.Where(new TField("A", "Area"), OperadoresFiltros.Igual, new TField("SE", "Area"));
                Seccion.Where(new TField("A", "Depto"), OperadoresFiltros.Igual, new TField("SE", "Depto"));
                Seccion.Where(new TField("A", "Seccion"), OperadoresFiltros.Igual, new TField("SE", "Id"));

                TJoin Oficina = new TJoin(TTipoJoin.Left, "pl_oficinas", "O");
                Oficina.Where(new TField("A", "Empresa"), OperadoresFiltros.Igual, new TField("O", "Empresa"));
                Oficina.Where(new TField("A", "Area"), OperadoresFiltros.Igual, new TField("O", "Area"));
                Oficina.Where(new TField("A", "Depto"), OperadoresFiltros.Igual, new TField("O", "Depto"));
                Oficina.Where(new TField("A", "Seccion"), OperadoresFiltros.Igual, new TField("O", "Seccion"));
                Oficina.Where(new TField("A", "Oficina"), OperadoresFiltros.Igual, new TField("O", "id"));

                TQuery query = new TQuery(_Transaccion.Conexion);
                // The id is the four numeric levels cast to varchar and joined with "-", so area
                // 3, department 12, section 1 and office 5 give "3-12-1-5". LlenaRegistroUbicacion
                // reads the alias ubicacion_id as Ubicacion_id; a DataTable finds a column name
                // case-insensitively when there is no exact match.
                query.Selected(new TConcat(new TConcat(new TConcat(new TCast(new TField("A", "Area"), TypeField.Varchar)
                                    , new TCast(new TField("A", "Depto"), TypeField.Varchar)
                                    , "-"), new TCast(new TField("A", "Seccion"), TypeField.Varchar), "-")
                                    , new TCast(new TField("A", "Oficina"), TypeField.Varchar), "ubicacion_id", "-"));
                query.Selected(new TField("A", "Empresa"));
                query.Selected(new TField("A", "Empleado"));
                // The name joins the area, department, section and office descriptions with "-" in
                // the same order as the id.
                query.Selected(new TConcat(new TConcat(new TConcat(new TField("AR", "Descripcion")
                                    , new TField("DE", "Descripcion"), "-"), new TField("SE", "Descripcion"), "-")
                                    , new TField("O", "Descripcion"), "Ubicacion_Nombre", "-"));
                query.Selected(new TField("A", "Area", "AreaId"));
                query.Selected(new TField("A", "Depto", "DeptoId"));
                query.Selected(new TField("A", "Seccion", "SeccionId"));
                query.Selected(new TField("A", "Oficina", "OficinaId"));
                query.From(new TFrom("PL_Empleados_Ubicacion", "A", true));
                query.From(Area);
                query.From(Depto);
                query.From(Seccion);
                query.From(Oficina);
                query.Where(new TField("A", "Empresa"), OperadoresFiltros.Igual, new TValue(pEmpresa));
                query.Where(new TField("A", "Empleado"), OperadoresFiltros.Igual, new TValue(pEmpleado));
                // The empty table prefix makes the sort use the computed Ubicacion_Nombre alias,
                // so the list comes back ordered by full location name.
                query.OrdenBy(new TField("", "Ubicacion_Nombre"));

                // A failed Open yields one element that carries MsgError. A successful Open with
                // no rows leaves the list empty.
                if (query.Open())
                {
                    if (query.RowCount > 0)
                    {
                        foreach (DataRow row in query.Data.Rows)
                        {
                            item = new TRegUbicaciones();
                            LlenaRegistroUbicacion(item, row);
                            list.Add(item);
                        }
                    }
                }
                else
                {
                    item = new TRegUbicaciones();
                    item.MsgError = query.MSG_Error;
                    list.Add(item);
                }
            }
            catch (Exception ex)
            {
                // Clear drops rows mapped before the exception, for instance before a DBNull hit
                // an int read in LlenaRegistroUbicacion, so the error element is the only one
                // returned.
                list.Clear();
                item = new TRegUbicaciones();
                item.MsgError = ex.Message;
                list.Add(item);
            }
            return list;
        }

        /// <summary>
        /// Lists one employee's requests made between two dates, newest first, with the employee's
        /// name, current location and the location stored on the request. Each row goes through
        /// LlenaRegistro, so each adds one ConsultaDiasVacacionesRH query.
        /// </summary>
        public List<TRegAutogestion> List(int pEmpresa, int pEmpleado, string pFechaDesde, string pFechaHasta
            , string pTipoSolicitud)
        {
            List<TRegAutogestion> list = new List<TRegAutogestion>();
            TRegAutogestion item;

            try
            {
                TQuery query = new TQuery(_Transaccion.Conexion);
                query.Selected(new TField("A", "Gestion_id"));
                query.Selected(new TField("A", "Empresa"));
                query.Selected(new TField("A", "Empleado"));
                query.Selected(new TField("A", "Gestion_Tipo"));
                query.Selected(new TField("A", "Gestion_SubTipo"));
                query.Selected(new TField("A", "Gestion_DiasSolicitado"));
                query.Selected(new TField("A", "Gestion_FechaDesde"));
                query.Selected(new TField("A", "Gestion_FechaHasta"));
                query.Selected(new TField("A", "Gestion_FechaSolicitud"));
                query.Selected(new TField("A", "Gestion_Comentario"));
                query.Selected(new TField("A", "Gestion_Estado"));
                query.Selected(new TField("A", "Gestion_FecActualizacion"));
                query.Selected(new TField("A", "Gestion_NombreArchivo"));
                query.Selected(new TField("E", "DiasVac", "Gestion_DiasDisponibles"));
                // FPL_Ubicacion is a database function called twice: once with the employee's
                // current location from PL_Empleados, and once with the location saved on the
                // request, both under the employee's company.
                query.Selected(new TField("", "dbo.FPL_Ubicacion(E.Empresa, E.Area, E.Depto, E.Seccion, E.Oficina)", "EmpleadoUbicacion"));
                query.Selected(new TField("", "dbo.FPL_Ubicacion(E.Empresa, A.Area, A.Depto, A.Seccion, A.Oficina)", "UbicacionAutogestion"));
                query.Selected(new TConcat(new TConcat(new TField("", "rtrim(Nombre)"), new TField("", "rtrim(Apellido1)"), " ")
                    , new TField("", "rtrim(Apellido2)"), "EmpleadoNombre", " "));
                // Placeholder int columns exist so LlenaRegistro's Field<int> reads of Anterior,
                // siguiente and Pendiente succeed. Every row from this query therefore has
                // Anterior_id 0, Siguiente_id 0 and Pendiente false.
                query.Selected(new TCast(new TValue("0"), TypeField.Int, "Anterior"));
                query.Selected(new TCast(new TValue("0"), TypeField.Int, "siguiente"));
                query.Selected(new TValue(0, "Pendiente"));
                query.From(new TFrom("RH_Autogestion", "A", true));
                // PL_Empleados is listed in FROM and tied by the two Where conditions on Empresa
                // and Empleado, which acts as an inner join, so a request whose employee row is
                // missing isn't returned.
                query.From(new TFrom("PL_Empleados", "E", true));
                query.Where(new TField("A", "Empresa"), OperadoresFiltros.Igual, new TValue(pEmpresa));
                query.Where(new TField("A", "Empleado"), OperadoresFiltros.Igual, new TValue(pEmpleado));
                // The upper bound is one day after pFechaHasta with a strict less-than. Requests
                // stamped at any time on the pFechaHasta day still fall inside the range, as long
                // as pFechaHasta is a plain date.
                query.Where(new TField("A", "Gestion_FechaSolicitud"), OperadoresFiltros.MayorOIgual, new TValue(pFechaDesde));
                query.Where(new TField("A", "Gestion_FechaSolicitud"), OperadoresFiltros.Menor,
                        new TDateADD(new TValue(pFechaHasta), new TValue(1), PartOfDate.DD, ""));
                // Leaves out the "EL" state that Delete writes.
                query.Where(new TField("A", "Gestion_Estado"), OperadoresFiltros.Diferente, new TValue("EL"));
                query.Where(new TField("E", "Empresa"), OperadoresFiltros.Igual, new TField("A", "Empresa"));
                query.Where(new TField("E", "Empleado"), OperadoresFiltros.Igual, new TField("A", "Empleado"));
                // "TO" adds no type filter. "COS" and "COL" both select type "CO" and build the
                // subtype from "C" plus the third character: "COL".Substring(2, 1) is "L", giving
                // "CL", and "COS" gives "CS". Any other value is matched exactly against
                // Gestion_Tipo.
                switch (pTipoSolicitud)
                {
                    case ("TO"):
                        break;
                    case ("COS"):
                    case ("COL"):
                        query.Where(new TField("A", "Gestion_Tipo"), OperadoresFiltros.Igual, new TValue("CO"));
                        query.Where(new TField("A", "Gestion_SubTipo"), OperadoresFiltros.Igual, new TValue("C" + pTipoSolicitud.Substring(2, 1)));
                        break;
                    default:
                        query.Where(new TField("A", "Gestion_Tipo"), OperadoresFiltros.Igual, new TValue(pTipoSolicitud));
                        break;
                }
                query.OrdenBy(new TField("A", "Gestion_FechaSolicitud"), TipoOrden.Descendente);
                if (query.Open())
                {
                    if (query.RowCount > 0)
                    {
                        foreach (DataRow row in query.Data.Rows)
                        {
                            item = new TRegAutogestion();
                            LlenaRegistro(item, row);
                            list.Add(item);
                        }
                    }
                }
                else
                {
                    item = new TRegAutogestion();
                    item.MsgError = query.MSG_Error;
                    list.Add(item);
                }
            }
            catch (Exception ex)
            {
                // Clear drops any rows mapped before the exception, so the caller sees only the
                // error element.
                list.Clear();
                item = new TRegAutogestion();
                item.MsgError = ex.Message;
                list.Add(item);
            }
            return list;
        }

        /// <summary>
        /// Runs RH_ListaAprobacionesPendientes with positional parameters and maps each row with
        /// pDatosEmpleado set. The procedure's result must therefore include every column
        /// LlenaRegistro reads plus EmpleadoUbicacion and EmpleadoPuesto; otherwise the mapping
        /// throws and the list is replaced by one error element.
        /// </summary>
        public List<TRegAutogestion> ListAprobacionesPendientes(int pEmpresa, int pEmpleado, string pFechaDesde, string pFechaHasta
            , string pTipoSolicitud)
        {
            List<TRegAutogestion> list = new List<TRegAutogestion>();
            TRegAutogestion item;

            try
            {
                TStoreProcedure query = new TStoreProcedure(_Transaccion.Conexion);
                query.SpName = "RH_ListaAprobacionesPendientes";
                query.ResultData = true;
                query.Param(new TValue(pEmpresa));
                query.Param(new TValue(pEmpleado));
                query.Param(new TValue(pFechaDesde));
                query.Param(new TValue(pFechaHasta));
                query.Param(new TValue(pTipoSolicitud));
                // The sixth argument is the literal text "true"; the historic list passes pEstado
                // in the same position.
                query.Param(new TValue("true"));
                if (query.Execute())
                {
                    // Rows in query.Data are mapped only when RowAfected is positive; otherwise
                    // the list stays empty with no MsgError.
                    if (query.RowAfected > 0)
                    {
                        foreach (DataRow row in query.Data.Rows)
                        {
                            item = new TRegAutogestion();
                            LlenaRegistro(item, row, true);
                            list.Add(item);
                        }
                    }
                }
                else
                {
                    item = new TRegAutogestion();
                    item.MsgError = query.MSG_Error;
                    list.Add(item);
                }
            }
            catch (Exception ex)
            {
                list.Clear();
                item = new TRegAutogestion();
                item.MsgError = ex.Message;
                list.Add(item);
            }
            return list;
        }

        /// <summary>
        /// Same flow as ListAprobacionesPendientes, against RH_ListaAprobacionesHistoricos, with
        /// pEstado as the sixth positional parameter.
        /// </summary>
        public List<TRegAutogestion> ListAprobacionesHistoricos(int pEmpresa, int pEmpleado, string pFechaDesde, string pFechaHasta
            , string pTipoSolicitud, string pEstado)
        {
            List<TRegAutogestion> list = new List<TRegAutogestion>();
            TRegAutogestion item;

            try
            {
                TStoreProcedure query = new TStoreProcedure(_Transaccion.Conexion);
                query.SpName = "RH_ListaAprobacionesHistoricos";
                query.ResultData = true;
                query.Param(new TValue(pEmpresa));
                query.Param(new TValue(pEmpleado));
                query.Param(new TValue(pFechaDesde));
                query.Param(new TValue(pFechaHasta));
                query.Param(new TValue(pTipoSolicitud));
                query.Param(new TValue(pEstado));
                if (query.Execute())
                {
                    if (query.RowAfected > 0)
                    {
                        foreach (DataRow row in query.Data.Rows)
                        {
                            item = new TRegAutogestion();
                            LlenaRegistro(item, row, true);
                            list.Add(item);
                        }
                    }
                }
                else
                {
                    item = new TRegAutogestion();
                    item.MsgError = query.MSG_Error;
                    list.Add(item);
                }
            }
            catch (Exception ex)
            {
                list.Clear();
                item = new TRegAutogestion();
                item.MsgError = ex.Message;
                list.Add(item);
            }
            return list;
        }

        /// <summary>
        /// Returns the approval trail of one request: every RH_Autogestion_Aprobaciones row with
        /// that Gestion_id, with the approver's name. The left join keeps rows whose Empresa and
        /// Empleado have no PL_Empleados match, and ISNULL then supplies "Módulo RH" when the
        /// concatenated name is null. Gestion_id on each item comes from the argument, not the row.
        /// </summary>
        public List<TRegAutogestionAprobaciones> ListAprobaciones(int pGestion_id)
        {
            List<TRegAutogestionAprobaciones> list = new List<TRegAutogestionAprobaciones>();
            TRegAutogestionAprobaciones item;

            try
            {
                TJoin Empleado = new TJoin(TTipoJoin.Left, "PL_Empleados", "E");
                Empleado.Where(new TField("A", "Empresa"), OperadoresFiltros.Igual, new TField("E", "Empresa"));
                Empleado.Where(new TField("A", "Empleado"), OperadoresFiltros.Igual, new TField("E", "Empleado"));

                TQuery query = new TQuery(_Transaccion.Conexion);
                query.Selected(new TField("A", "Gestion_id"));
                query.Selected(new TField("A", "Empresa"));
                query.Selected(new TField("A", "Empleado"));
                query.Selected(new TField("A", "Gestion_Fecha"));
                query.Selected(new TField("A", "Gestion_Comentario"));
                query.Selected(new TField("A", "Gestion_Estado"));
                query.Selected(new TIsNull(new TConcat(
                              new TConcat(new TField("", "rtrim(Nombre)"), new TField("", "rtrim(Apellido1)"), " ")
                            , new TField("", "rtrim(Apellido2)"), "EmpleadoNombre", " ")
                            , new TValue("Módulo RH"), "EmpleadoNombre"));
                query.From(new TFrom("RH_Autogestion_Aprobaciones", "A", true));
                query.From(Empleado);
                query.Where(new TField("A", "Gestion_id"), OperadoresFiltros.Igual, new TValue(pGestion_id));
                if (query.Open())
                {
                    if (query.RowCount > 0)
                    {
                        foreach (DataRow row in query.Data.Rows)
                        {
                            item = new TRegAutogestionAprobaciones();
                            item.Gestion_id = pGestion_id;
                            // Field<int> and Field<DateTime> throw on DBNull, so a null in any of
                            // these columns sends control to the catch and the whole result
                            // becomes one error element.
                            item.Empresa = row.Field<int>("Empresa");
                            item.Empleado = row.Field<int>("Empleado");
                            item.Gestion_Fecha = row.Field<DateTime>("Gestion_Fecha");
                            item.Gestion_Comentario = row.Field<string>("Gestion_Comentario");
                            item.Gestion_Estado = row.Field<string>("Gestion_Estado");
                            item.EmpleadoNombre = row.Table.Columns.Contains("EmpleadoNombre") ? row.Field<string>("EmpleadoNombre"): "";
                            list.Add(item);
                        }
                    }
                }
                else
                {
                    item = new TRegAutogestionAprobaciones();
                    item.MsgError = query.MSG_Error;
                    list.Add(item);
                }
            }
            catch (Exception ex)
            {
                list.Clear();
                item = new TRegAutogestionAprobaciones();
                item.MsgError = ex.Message;
                list.Add(item);
            }
            return list;
        }

        /// <summary>
        /// Overload that also filters by company and by one exact Gestion_Estado, and falls back to
        /// an empty name instead of "Módulo RH". ToList builds every item before AddRange runs, so
        /// a mapping failure on any row adds none of them before the catch replaces the list.
        /// </summary>
        public List<TRegAutogestionAprobaciones> ListAprobaciones(int Empresa ,int pGestion_id, string Estado)
        {
            List<TRegAutogestionAprobaciones> list = new List<TRegAutogestionAprobaciones>();
            TRegAutogestionAprobaciones item;

            try
            {
                TJoin Empleado = new TJoin(TTipoJoin.Left, "PL_Empleados", "E");
                Empleado.Where(new TField("A", "Empresa"), OperadoresFiltros.Igual, new TField("E", "Empresa"));
                Empleado.Where(new TField("A", "Empleado"), OperadoresFiltros.Igual, new TField("E", "Empleado"));

                TQuery query = new TQuery(_Transaccion.Conexion);
                query.Selected(new TField("A", "Gestion_id"));
                query.Selected(new TField("A", "Empresa"));
                query.Selected(new TField("A", "Empleado"));
                query.Selected(new TField("A", "Gestion_Fecha"));
                query.Selected(new TField("A", "Gestion_Comentario"));
                query.Selected(new TField("A", "Gestion_Estado"));
                query.Selected(new TIsNull(new TConcat(
                              new TConcat(new TField("", "rtrim(Nombre)"), new TField("", "rtrim(Apellido1)"), " ")
                            , new TField("", "rtrim(Apellido2)"), "EmpleadoNombre", " ")
                            , new TValue(""), "EmpleadoNombre"));
                query.From(new TFrom("RH_Autogestion_Aprobaciones", "A", true));
                query.From(Empleado);
                query.Where(new TField("A", "Empresa"), OperadoresFiltros.Igual, new TValue(Empresa));
                query.Where(new TField("A", "Gestion_id"), OperadoresFiltros.Igual, new TValue(pGestion_id));
                query.Where(new TField("A", "Gestion_Estado"), OperadoresFiltros.Igual, new TValue(Estado));
                if (query.Open())
                {
                    if (query.RowCount > 0)
                    {
                        list.AddRange(query.Data.AsEnumerable()
                                        .Select(row => new TRegAutogestionAprobaciones() {
                                            Gestion_id = pGestion_id,
                                            Empresa = row.Field<int>("Empresa"),
                                            Empleado = row.Field<int>("Empleado"),
                                            Gestion_Fecha = row.Field<DateTime>("Gestion_Fecha"),
                                            Gestion_Comentario = row.Field<string>("Gestion_Comentario"),
                                            Gestion_Estado = row.Field<string>("Gestion_Estado"),
                                            EmpleadoNombre = row.Field<string>("EmpleadoNombre")
                                        })
                                        .ToList());
                    }
                }
                else
                {
                    item = new TRegAutogestionAprobaciones();
                    item.MsgError = query.MSG_Error;
                    list.Add(item);
                }
            }
            catch (Exception ex)
            {
                list.Clear();
                item = new TRegAutogestionAprobaciones();
                item.MsgError = ex.Message;
                list.Add(item);
            }
            return list;
        }

        /// <summary>
        /// Company-wide search over RH_Autogestion for a period, joined to the employee, job title
        /// and payroll type. Fields are mapped one by one instead of through LlenaRegistro, so
        /// ConsultaDiasVacacionesRH doesn't run per row and unselected fields such as
        /// Gestion_FechaSolicitud keep their defaults.
        /// </summary>
        public List<TRegAutogestion> ConsultaAutogestion(int Empresa, string Estado, string Tipo, DateTime PeriodoInicial, DateTime PeriodoFinal, string EstadoNoEn)
        {
            List<TRegAutogestion> list = new List<TRegAutogestion>();
            TRegAutogestion item;
            try
            {
                TJoin Empleado = new TJoin(TTipoJoin.Left, "PL_Empleados", "E");
                Empleado.Where(new TField("A", "Empresa"), OperadoresFiltros.Igual, new TField("E", "Empresa"));
                Empleado.Where(new TField("A", "Empleado"), OperadoresFiltros.Igual, new TField("E", "Empleado"));

                // Puesto and Planilla hang off E, so when the employee row is missing they are
                // null too. The Field<decimal> and Field<int> reads of DiasVac, SalDia or
                // TipoPlanilla then throw, and the result collapses to one error element.
                TJoin Puesto = new TJoin(TTipoJoin.Left, "PL_Puestos", "P");
                Puesto.Where(new TField("P", "id"), OperadoresFiltros.Igual, new TField("E", "Puesto"));

                TJoin Planilla = new TJoin(TTipoJoin.Left, "PL_TipoPlanilla", "TP");
                Planilla.Where(new TField("E", "TipoPlanilla"), OperadoresFiltros.Igual, new TField("TP", "TipoPlanilla"));
                Planilla.Where(new TField("E", "Empresa"), OperadoresFiltros.Igual, new TField("TP", "Empresa"));

                TQuery query = new TQuery(_Transaccion.Conexion);
                query.Selected(new TField("A", "Empresa"));
                query.Selected(new TField("A", "Gestion_id"));
                query.Selected(new TField("A", "Empleado"));
                query.Selected(new TField("A", "Gestion_Tipo"));
                query.Selected(new TField("A", "Gestion_SubTipo"));
                query.Selected(new TField("A", "Gestion_FechaDesde"));
                query.Selected(new TField("A", "Gestion_FechaHasta"));
                query.Selected(new TIsNull(new TConcat(
                              new TConcat(new TField("", "rtrim(Nombre)"), new TField("", "rtrim(Apellido1)"), " ")
                            , new TField("", "rtrim(Apellido2)"), "EmpleadoNombre", " ")
                             , new TValue(""), "EmpleadoNombre"));
                query.Selected(new TField("P", "Descripcion", "Puesto"));
                query.Selected(new TField("A", "Gestion_DiasSolicitado"));
                query.Selected(new TField("A", "Gestion_Comentario"));
                query.Selected(new TField("A", "Gestion_Estado"));
                query.Selected(new TField("E", "DiasVac"));
                query.Selected(new TField("E", "SalDia"));
                query.Selected(new TField("E", "TipoPlanilla"));
                query.Selected(new TField("E", "email"));
                query.Selected(new TField("E", "email2"));
                query.Selected(new TField("A", "Area"));
                query.Selected(new TField("A", "Depto"));
                query.Selected(new TField("A", "Seccion"));
                query.Selected(new TField("A", "Oficina"));
                query.From(new TFrom("RH_Autogestion", "A", true));
                query.From(Empleado);
                query.From(Puesto);
                query.From(Planilla);
                query.Where(new TField("A", "Empresa"), OperadoresFiltros.Igual, new TValue(Empresa));
                // An empty Estado means any state. A null Estado is not equal to string.Empty, so
                // it still adds the filter.
                if (Estado != string.Empty)
                {
                    query.Where(new TField("A", "Gestion_Estado"), OperadoresFiltros.Igual, new TValue(Estado));
                }
                // Both bounds compare Gestion_FechaDesde, so a request is chosen by its start
                // date, inclusive at both ends. In .NET formatting the "/" in yyyy/MM/dd is the
                // current culture's date separator, so the text sent depends on the thread
                // culture.
                query.Where(new TField("A", "Gestion_FechaDesde"), OperadoresFiltros.MayorOIgual, new TValue($"{PeriodoInicial:yyyy/MM/dd}"));
                query.Where(new TField("A", "Gestion_FechaDesde"), OperadoresFiltros.MenorOIgual, new TValue($"{PeriodoFinal:yyyy/MM/dd}"));
                // Two OR terms on the type: the column equals Tipo, or Tipo itself equals "TOD",
                // which holds for every row, so "TOD" selects all types. TQuery decides how these
                // OR terms group with the AND conditions.
                query.WhereOR(new TField("A", "Gestion_Tipo"), OperadoresFiltros.Igual, new TValue(Tipo));
                query.WhereOR(new TValue(Tipo), OperadoresFiltros.Igual, new TValue("TOD"));
                if (EstadoNoEn != string.Empty)
                {
                    // EstadoNoEn goes to TConjunto as one string and becomes a NOT IN list,
                    // excluding those states on top of any Estado filter.
                    query.Where(new TField("A", "Gestion_Estado"), OperadoresFiltros.No_En, new TConjunto(EstadoNoEn));
                }
                if (query.Open())
                {
                    if (query.RowCount > 0)
                    {
                        for (int i = 0; i < query.Data.Rows.Count; i++)
                        {
                            item = new TRegAutogestion();
                            item.Empresa = query.Data.Rows[i].Field<int>("Empresa");
                            // Gestion_id is read as long here and in LlenaRegistro, while ListKey,
                            // Delete and AprobarRechazar take it as int.
                            item.Gestion_id = query.Data.Rows[i].Field<long>("Gestion_id");
                            item.Gestion_Tipo = query.Data.Rows[i].Field<string>("Gestion_Tipo");
                            item.Gestion_SubTipo = query.Data.Rows[i].Field<string>("Gestion_SubTipo");
                            item.Empleado = query.Data.Rows[i].Field<int>("Empleado");
                            item.Gestion_FechaDesde = query.Data.Rows[i].Field<DateTime>("Gestion_FechaDesde");
                            item.Gestion_FechaHasta = query.Data.Rows[i].Field<DateTime>("Gestion_FechaHasta");
                            item.EmpleadoPuesto = query.Data.Rows[i].Field<string>("Puesto");
                            item.Gestion_DiasSolicitado = query.Data.Rows[i].Field<decimal>("Gestion_DiasSolicitado");
                            item.Gestion_Comentario = query.Data.Rows[i].Field<string>("Gestion_Comentario");
                            item.Gestion_Estado = query.Data.Rows[i].Field<string>("Gestion_Estado");
                            item.EmpleadoNombre = query.Data.Rows[i].Field<string>("EmpleadoNombre");
                            item.DiasVac = query.Data.Rows[i].Field<decimal>("DiasVac");
                            item.SalDia = query.Data.Rows[i].Field<decimal>("SalDia");
                            item.TipoPlanilla = query.Data.Rows[i].Field<int>("TipoPlanilla");
                            item.email = query.Data.Rows[i].Field<string>("email");
                            item.email2 = query.Data.Rows[i].Field<string>("email2");
                            item.Area = query.Data.Rows[i].Field<int>("Area");
                            item.Depto = query.Data.Rows[i].Field<int>("Depto");
                            item.Seccion = query.Data.Rows[i].Field<int>("Seccion");
                            item.Oficina = query.Data.Rows[i].Field<int>("Oficina");
                            list.Add(item);
                        }
                    }
                }
                else
                {
                    item = new TRegAutogestion();
                    item.MsgError = query.MSG_Error;
                    list.Add(item);
                }
            }
            catch (Exception ex)
            {
                list.Clear();
                item = new TRegAutogestion();
                item.MsgError = ex.Message;
                list.Add(item);
            }
            return list;
        }

        /// <summary>
        /// Loads one request into cols. It reads RH_Autogestion_Jefe when pOrigen is "AGJ" and
        /// RH_Autogestion for any other value, including the "AGE" default. When nothing is found
        /// or the query fails, only MsgError changes and the other fields keep their earlier
        /// values. A successful load leaves MsgError as it was.
        /// </summary>
        public void ListKey(int pGestion_id, string pOrigen = "AGE")
        {
            try
            {
                TQuery query = new TQuery(_Transaccion.Conexion);
                query.Selected(new TField("A", "Gestion_id"));
                query.Selected(new TField("A", "Empresa"));
                query.Selected(new TField("A", "Empleado"));
                query.Selected(new TField("A", "Gestion_Tipo"));
                query.Selected(new TField("A", "Gestion_SubTipo"));
                query.Selected(new TField("A", "Gestion_DiasSolicitado"));
                query.Selected(new TField("A", "Gestion_FechaDesde"));
                query.Selected(new TField("A", "Gestion_FechaHasta"));
                query.Selected(new TField("A", "Gestion_FechaSolicitud"));
                query.Selected(new TField("A", "Gestion_Comentario"));
                query.Selected(new TField("A", "Gestion_Estado"));
                query.Selected(new TField("A", "Gestion_FecActualizacion"));
                query.Selected(new TField("E", "DiasVac", "Gestion_DiasDisponibles"));
                // Constant columns satisfy LlenaRegistro's reads: UbicacionAutogestion is always
                // an empty string here, the navigation ids are 0 and Pendiente is false.
                query.Selected(new TValue(0, "siguiente"));
                query.Selected(new TValue(0, "Anterior"));
                query.Selected(new TValue(0, "Pendiente"));
                query.Selected(new TValue("", "UbicacionAutogestion"));
                query.Selected(new TIsNull(new TConcat(
                            new TConcat(new TField("", "rtrim(Nombre)"), new TField("", "rtrim(Apellido1)"), " ")
                            , new TField("", "rtrim(Apellido2)"), "EmpleadoNombre", " ")
                        , new TValue(""), "EmpleadoNombre"));
                if (pOrigen == "AGJ")
                {
                    query.From(new TFrom("RH_Autogestion_Jefe", "A", true));
                }
                else
                {
                    query.From(new TFrom("RH_Autogestion", "A", true));
                }
                // Pl_Empleados is joined through the Where conditions on Empresa and Empleado, so
                // a request whose employee row is missing reads as not found.
                query.From(new TFrom("Pl_Empleados", "E", true));
                query.Where(new TField("A", "Gestion_id"), OperadoresFiltros.Igual, new TValue(pGestion_id));
                query.Where(new TField("A", "Empresa"), OperadoresFiltros.Igual, new TField("E", "Empresa"));
                query.Where(new TField("A", "Empleado"), OperadoresFiltros.Igual, new TField("E", "Empleado"));

                if (query.Open())
                {
                    if (query.RowCount > 0)
                    {
                        // Only the first row is mapped; if several rows carry this Gestion_id, the
                        // rest are ignored.
                        LlenaRegistro(cols, query.Data.Rows[0]);
                    }
                    else
                    {
                        cols.MsgError = "No se encontró el registro";
                    }
                }
                else
                {
                    cols.MsgError = query.MSG_Error;
                }
            }
            catch (Exception ex)
            {
                cols.MsgError = ex.Message;
            }

        }

        /// <summary>
        /// Adds one request row and returns true on success, or false with MsgError set. Gestion_id
        /// isn't supplied, the request date is the database's current date via TGetDate, and the
        /// location columns store the area, department, section and office given for the request.
        /// No transaction is begun here.
        /// </summary>
        public bool Insert(int pEmpresa, int pEmpleado, string pTipoSolicitud, string pSubTipoSolicitud, decimal pDiasSolicitados
            , string pFechaDesde, string pFechaHasta, string pComentario, int pArea, int pDepto, int pSeccion, int pOficina
            , string pUsuario, string pNombreArchivo)
        {
            bool result = false;

            try
            {
                TInsert query = new TInsert(_Transaccion.Conexion);
                query.Table = "RH_Autogestion";
                query.Into("Empresa", new TValue(pEmpresa));
                query.Into("Empleado", new TValue(pEmpleado));
                query.Into("Gestion_Tipo", new TValue(pTipoSolicitud));
                query.Into("Gestion_SubTipo", new TValue(pSubTipoSolicitud));
                query.Into("Gestion_DiasSolicitado", new TValue(pDiasSolicitados));
                query.Into("Gestion_FechaDesde", new TValue(pFechaDesde));
                query.Into("Gestion_FechaHasta", new TValue(pFechaHasta));
                query.Into("Gestion_FechaSolicitud", new TGetDate());
                query.Into("Gestion_Comentario", new TValue(pComentario));
                // Types "CO" and "AR" are stored already approved as "AP"; every other type is
                // stored pending as "PE".
                query.Into("Gestion_Estado", new TValue(pTipoSolicitud == "CO" || pTipoSolicitud == "AR" ? "AP": "PE"));
                query.Into("Usuario_Modifica", new TValue(pUsuario));
                query.Into("Area", new TValue(pArea));
                query.Into("Depto", new TValue(pDepto));
                query.Into("Seccion", new TValue(pSeccion));
                query.Into("Oficina", new TValue(pOficina));
                query.Into("Gestion_NombreArchivo", new TValue(pNombreArchivo));
                if (query.Execute())
                {
                    result = true;
                }
                else
                {
                    MsgError = query.MSG_Error;
                }
            }
            catch (Exception ex)
            {
                MsgError = ex.Message;
            }
            return result;
        }

        /// <summary>
        /// Hands the upload to TParametrosGenerales with TipoCargaArchivo.Autogestion on the same
        /// connection. Success passes its message back; failure copies its MsgError here and
        /// returns an empty message. There is no try/catch, so exceptions from the call reach the
        /// caller.
        /// </summary>
        public (bool pBolean, string pMessage) CargarArchivo(int pEmpresa, int pEmpleado, string pNombreArchivo, string pArchivo)
        {
            TParametrosGenerales _ParametrosGenerales = new TParametrosGenerales(_Transaccion.Conexion);
            var resultado = _ParametrosGenerales.CargarArchivo(TipoCargaArchivo.Autogestion, pEmpresa, pEmpleado, pNombreArchivo, pArchivo);
            if (resultado.Item1)
            {
                return (true, resultado.Item2);
            }
            else
            {
                MsgError = _ParametrosGenerales.MsgError;
                return (false, "");
            }

        }

        /// <summary>
        /// Soft delete: sets Gestion_Estado to "EL", which List and ConsultaDiasVacacionesRH skip,
        /// and keeps the row. It matches on Gestion_id alone, with no company filter.
        /// </summary>
        public bool Delete(int pGestion_id)
        {
            bool result = false;

            try
            {
                TUpdate query = new TUpdate(_Transaccion.Conexion);
                query.Table = "RH_Autogestion";
                query.SetValue("Gestion_Estado", new TValue("EL"));
                query.Where(new TField("Gestion_id"), OperadoresFiltros.Igual, new TValue(pGestion_id));
                if (query.Execute())
                {
                    result = true;
                }
                else
                {
                    MsgError = query.MSG_Error;
                }
            }
            catch (Exception ex)
            {
                MsgError = ex.Message;
            }
            return result;
        }

        /// <summary>
        /// Records an approver's decision and updates the request inside a transaction begun on
        /// _Transaccion. First it inserts a trail row, then it sets the request's state, using the
        /// Jefe tables for both when pOrigen is "AGJ". A failure in either step is thrown into the
        /// catch, which calls RollBack before recording MsgError.
        /// </summary>
        public bool AprobarRechazar(int pGestion_id, string pOrigen, int pEmpresa, int pEmpleado, string pComentario
            , string pEstado, bool pApruebaAccion)
        {
            bool result = false;

            try
            {
                // Sets the request's new state. "RE" is kept as is; otherwise pApruebaAccion
                // chooses "AP" when true or "EP" when false. For example, pEstado "AP" with
                // pApruebaAccion false stores "EP" on the request.
                string xEstado = (pEstado == "RE" ? pEstado : (pApruebaAccion ? "AP" : "EP"));
                _Transaccion.BeginTransaction();

                TInsert query = new TInsert(_Transaccion.Conexion);
                query.Into("Gestion_id", new TValue(pGestion_id));
                query.Into("Gestion_Fecha", new TGetDate());
                query.Into("Empresa", new TValue(pEmpresa));
                query.Into("Empleado", new TValue(pEmpleado));
                query.Into("Gestion_Comentario", new TValue(pComentario));
                // The trail row stores pEstado as given, not xEstado, so it can differ from the
                // state written to the request.
                query.Into("Gestion_Estado", new TValue(pEstado));
                if (pOrigen == "AGJ")
                {
                    query.Table = "RH_Autogestion_Jefe_Aprobaciones";
                }
                else
                {
                    query.Table = "RH_Autogestion_Aprobaciones";
                }
                if (query.Execute())
                {
                    TUpdate query2 = new TUpdate (_Transaccion.Conexion);
                    if (pOrigen == "AGJ")
                    {
                        query2.Table = "RH_Autogestion_Jefe";
                    }
                    else
                    {
                        query2.Table = "RH_Autogestion";
                    }
                    query2.SetValue("Gestion_Estado", new TValue(xEstado));
                    query2.SetValue("Usuario_Fecha_Actualiza", new TGetDate());
                    // The update matches Gestion_id only, in the table chosen by pOrigen.
                    query2.Where(new TField("Gestion_id"), OperadoresFiltros.Igual, new TValue(pGestion_id));
                    if (query2.Execute())
                    {
                        result = true;
                    }
                    else
                    { 
                        throw new Exception(query2.MSG_Error); 
                    }
                }
                else { 
                    throw new Exception(query.MSG_Error); 
                }
                // Commit is reached only when both statements succeed, because each failure throws
                // before this point.
                _Transaccion.Commit();
            }
            catch (Exception e)
            {
                // RollBack runs for any exception after the try starts, including one from
                // BeginTransaction itself; result stays false.
                _Transaccion.RollBack();
                MsgError = e.Message;
            }
            return result;
        }
        /// <summary>
        /// Procedimiento de actualización de estado por parte del aprobador de vacaciones, se filtra por Empresa, Empleado, Id de Gestión y tipo.
        /// </summary>
        /// <returns></returns>
        public bool Modificar_Estado ()
        {
            // Every filter value and the new state come from cols, so cols must hold the target
            // request (for instance via ListKey) and carry the new Gestion_Estado. All four
            // conditions must match, so a row whose Gestion_Tipo differs from cols is left
            // untouched.
            bool result = false;
            try
            {
                TUpdate query = new TUpdate(_Transaccion.Conexion);
                query.Table = "RH_Autogestion";
                query.SetValue("Gestion_Estado", new TValue(cols.Gestion_Estado));
                query.Where(new TField("Empresa"), OperadoresFiltros.Igual, new TValue(cols.Empresa));
                query.Where(new TField("Empleado"), OperadoresFiltros.Igual, new TValue(cols.Empleado));
                query.Where(new TField("Gestion_id"), OperadoresFiltros.Igual, new TValue(cols.Gestion_id));
                query.Where(new TField("Gestion_Tipo"), OperadoresFiltros.Igual, new TValue(cols.Gestion_Tipo));
                if (query.Execute())
                {
                    result = true;
                }
                else
                {
                    MsgError = query.MSG_Error;
                }
            }
            catch (Exception ex)
            {
                MsgError = ex.Message;
            }
            return result;
        }
        /// <summary>
        /// Like AprobarRechazar but always on RH_Autogestion, and pEstado is written unchanged to
        /// both the trail row and the request. No transaction is begun or committed here, so the
        /// insert and update are grouped only if the caller has one open on _Transaccion. Failures
        /// are thrown into the catch, which only records MsgError.
        /// </summary>
        public bool Aprobar(long pGestion_id, int pEmpresa, int pEmpleado, string pComentario, string pEstado)
        {
            bool result = false;

            try
            {
                TInsert query = new TInsert(_Transaccion.Conexion);
                query.Into("Gestion_id", new TValue(pGestion_id));
                query.Into("Gestion_Fecha", new TGetDate());
                query.Into("Empresa", new TValue(pEmpresa));
                query.Into("Empleado", new TValue(pEmpleado));
                query.Into("Gestion_Comentario", new TValue(pComentario));
                query.Into("Gestion_Estado", new TValue(pEstado));
                query.Table = "RH_Autogestion_Aprobaciones";
                if (query.Execute())
                {
                    TUpdate query2 = new TUpdate(_Transaccion.Conexion);
                    query2.Table = "RH_Autogestion";
                    query2.SetValue("Gestion_Estado", new TValue(pEstado));
                    query2.SetValue("Usuario_Fecha_Actualiza", new TGetDate());
                    query2.Where(new TField("Gestion_id"), OperadoresFiltros.Igual, new TValue(pGestion_id));
                    if (query2.Execute())
                    {
                        result = true;
                    }
                    else { throw new Exception(query2.MSG_Error); }
                }
                else { throw new Exception(query.MSG_Error); }
            }
            catch (Exception ex)
            {
                MsgError = ex.Message;
            }
            return result;
        }

        /// <summary>
        /// Totals Gestion_DiasSolicitado over all of an employee's requests of any type whose state
        /// is not "FI", "RE" or "EL". ISNULL counts null days as 0.0. The parameters are employee
        /// first, then company. Every failure returns 0, the same as having no days.
        /// </summary>
        public decimal ConsultaDiasVacacionesRH(int pEmpleado, int pEmpresa)
        {
            decimal _DiasSolicitados;
            try
            {
                TQuery query = new TQuery(_Transaccion.Conexion);
                query.Selected(new TSum(new TIsNull(new TField("Gestion_DiasSolicitado"), new TValue("0.0")), "Total"));
                query.From(new TFrom("RH_Autogestion", true));
                query.Where(new TField("Empresa"), OperadoresFiltros.Igual, new TValue(pEmpresa));
                query.Where(new TField("Empleado"), OperadoresFiltros.Igual, new TValue(pEmpleado));
                // Only "FI", "RE" and "EL" are left out, so "PE", "AP" and "EP" requests all count
                // toward the total.
                query.Where(new TField("Gestion_Estado"), OperadoresFiltros.Diferente, new TValue("FI"));
                query.Where(new TField("Gestion_Estado"), OperadoresFiltros.Diferente, new TValue("RE"));
                query.Where(new TField("Gestion_Estado"), OperadoresFiltros.Diferente, new TValue("EL"));

                if (query.Open())
                {
                    if (query.RowCount > 0)
                    {
                        // SUM over no matching rows still returns one row whose Total is NULL.
                        // RowCount is then 1, Field<decimal> throws on DBNull and the catch
                        // returns 0, so an employee with no counted requests reaches 0 through the
                        // exception path.
                        _DiasSolicitados = query.Data.Rows[0].Field<decimal>("Total");
                    }
                    else
                    {
                        _DiasSolicitados = 0;
                    }
                }
                else
                {
                    _DiasSolicitados = 0;
                }
            }
            catch (Exception)
            {
                _DiasSolicitados = 0;
            }
            return _DiasSolicitados;
        }

        /// <summary>
        /// Maps a request row into Registro. The row must contain every column read here, with
        /// non-null values for the int, long, decimal and DateTime fields, because Field&lt;T&gt;
        /// throws on DBNull for those; the callers' queries add constant columns to meet this.
        /// ConsultaDiasVacacionesRH runs once per mapped row.
        /// </summary>
        private void LlenaRegistro(TRegAutogestion Registro, DataRow item, bool pDatosEmpleado = false)
        {
            Registro.Gestion_id = item.Field<long>("Gestion_id");
            Registro.Empresa = item.Field<int>("Empresa");
            Registro.Empleado = item.Field<int>("Empleado");
            Registro.Gestion_Tipo = item.Field<string>("Gestion_Tipo");
            Registro.Gestion_SubTipo = item.Field<string>("Gestion_SubTipo");
            Registro.Gestion_DiasSolicitado = item.Field<decimal>("Gestion_DiasSolicitado");
            Registro.Gestion_FechaDesde = item.Field<DateTime>("Gestion_FechaDesde");
            Registro.Gestion_FechaHasta = item.Field<DateTime>("Gestion_FechaHasta");
            Registro.Gestion_FechaSolicitud = item.Field<DateTime>("Gestion_FechaSolicitud");
            Registro.Gestion_Comentario = item.Field<string>("Gestion_Comentario");
            Registro.Gestion_Estado = item.Field<string>("Gestion_Estado");
            Registro.Gestion_FecActualizacion = item.Field<DateTime>("Gestion_FecActualizacion");
            Registro.Gestion_DiasDisponibles = item.Field<decimal>("Gestion_DiasDisponibles");
            // Pendiente arrives as an int; any nonzero value becomes true.
            Registro.Pendiente = (item.Field<int>("Pendiente") != 0);
            Registro.Anterior_id = item.Field<int>("Anterior");
            Registro.Siguiente_id = item.Field<int>("siguiente");
            Registro.UbicacionAutogestion = item.Field<string>("UbicacionAutogestion");
            // Passes employee first, then company, matching ConsultaDiasVacacionesRH's parameter
            // order.
            Registro.DiasVacacionesPendientesRH = ConsultaDiasVacacionesRH(Registro.Empleado, Registro.Empresa);
            Registro.EmpleadoNombre = item.Table.Columns.Contains("EmpleadoNombre") ? item.Field<string>("EmpleadoNombre") : "";
            Registro.Origen = "";
            // Origen is optional. When the column is absent the access throws, the empty catch
            // swallows it and Origen stays "". A column that is present but null sets Origen to
            // null.
            try { Registro.Origen = item.Field<string>("Origen"); } catch { };
            // Only the two stored-procedure lists pass true, so only their result sets must
            // include EmpleadoUbicacion and EmpleadoPuesto.
            if (pDatosEmpleado == true)
            {
                Registro.EmpleadoUbicacion = item.Field<string>("EmpleadoUbicacion");
                Registro.EmpleadoPuesto = item.Field<string>("EmpleadoPuesto");
            }
        }

        /// <summary>
        /// Maps a List_Ubicaciones row. Empresa, Empleado and the four level ids are read as int,
        /// so a null in any of them throws into List_Ubicaciones' catch.
        /// </summary>
        private void LlenaRegistroUbicacion(TRegUbicaciones Registro, DataRow item, bool pDatosEmpleado = false)
        {
            Registro.Ubicacion_id = item.Field<string>("Ubicacion_id");
            Registro.Empresa = item.Field<int>("Empresa");
            Registro.Empleado = item.Field<int>("Empleado");
            Registro.AreaId = item.Field<int>("AreaId");
            Registro.DeptoId = item.Field<int>("DeptoId");
            Registro.SeccionId = item.Field<int>("SeccionId");
            Registro.OficinaId = item.Field<int>("OficinaId");
            Registro.Ubicacion_Nombre = item.Field<string>("Ubicacion_Nombre");
        }

        /// <summary>
        /// Asks pl_DiasAplicar how many days apply between two dates for a company and payroll
        /// type, and returns the count in DiasSolicitados. The dates are strings, so the yyyyMMdd
        /// specifier leaves them unchanged and they reach the procedure exactly as passed. An
        /// exception returns a record with MsgError; a failed Execute returns the record with
        /// neither days nor MsgError set.
        /// </summary>
        public TRegAutogestion Autogestion_Valida_DiasSolicitados(int pEmpresa, int pTipoPlanilla, string pFechaDesde, string pFechaHasta)
        {
            TRegAutogestion item = new TRegAutogestion();
            try
            {
                TStoreProcedure query = new TStoreProcedure(_Transaccion.Conexion);
                query.SpName = "pl_DiasAplicar";
                query.ResultData = true;
                query.Param(new TValue(pEmpresa));
                query.Param(new TValue(pTipoPlanilla));
                query.Param(new TValue($"{pFechaDesde:yyyyMMdd}"));
                query.Param(new TValue($"{pFechaHasta:yyyyMMdd}"));
                if (query.Execute())
                {
                    if (query.RowAfected > 0)
                    {
                        foreach (DataRow row in query.Data.Rows)
                        {
                            // Only the first row is used: Aplicar is read as int, converted to
                            // decimal and returned at once.
                            item.DiasSolicitados = (decimal)row.Field<int>("Aplicar");
                            return item;
                        }
                    }
                    else {
                        // When no rows come back, a fresh record with DiasSolicitados 0 is
                        // returned.
                        item = new TRegAutogestion();
                        item.DiasSolicitados = 0;
                        return item;
                    }
                }
            }
            catch (Exception ex)
            {
                item = new TRegAutogestion();
                item.MsgError = ex.Message;
                return item;
            }
            return item;
        }
    }
}
