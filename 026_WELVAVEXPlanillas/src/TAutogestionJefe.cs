/*
 * Reads and writes supervisor self-service requests kept in RH_Autogestion_Jefe. It also looks up
 * a supervisor's locations, direct reports and the approval trail of a request. The public methods
 * build their SQL with the query-builder objects on the connection of the inherited _Transaccion,
 * and the private LlenaRegistro helpers map each DataRow into a record. List methods report
 * failure inside the result: a list holding a single record with MsgError set, so callers must
 * check entries rather than expect exceptions. Write methods return a bool and leave the reason in
 * the inherited MsgError, while ListKey writes its single result into the shared cols property,
 * which the caller reads after the call.
 */
using System;
using System.Collections.Generic;
using System.Data;
using WELVAVEX.AccesoDatos;
using WELVAVEX.AccesoTablas;
using WELVAVEX.Mensajes;

namespace WELVAVEX.Planillas
{
    /// <summary>
    /// TAutogestionJefe
    /// </summary>
    public class TAutogestionJefe : TManagerTable
    {
        /// <summary>
        /// KeyList de TAutogestionJefe
        /// </summary>
        public TRegAutogestionJefe cols { get; set; }

        /// <summary>
        /// Constructor del Objeto
        /// </summary>
        /// <param name="pconexion"></param>
        public TAutogestionJefe(Acceso_Generico pconexion)
            : base(pconexion)
        {
            // Allocated once here so ListKey can fill it in place; each successful ListKey
            // overwrites its fields, and failures only set its MsgError.
            cols = new TRegAutogestionJefe();
        }

        /// <summary>
        /// Returns the locations assigned to an employee in PL_Empleados_Ubicacion, each with a
        /// composite id and a readable name taken from the area, department, section and office
        /// catalogs. A failed query yields one record carrying MsgError, and an exception first
        /// discards rows already mapped, so the result is either data or a single error entry.
        /// </summary>
        public List<TRegUbicaciones> List_UbicacionesJefe(int pEmpresa, int pEmpleado)
        {
            List<TRegUbicaciones> _Lista = new List<TRegUbicaciones>();
            TRegUbicaciones _registro;

            try
            {
                // The catalogs are left-joined, so a location row is still returned when a catalog
                // entry is missing. Areas are matched by id alone, while each lower level is
                // matched on company plus every parent key: a department by company, area and id,
                // a section by adding the department, an office by adding the section.
                TJoin Join_Areas = new TJoin(TTipoJoin.Left, "pl_areas", "AR");
                Join_Areas.Where(new TField("A", "Area"), OperadoresFiltros.Igual, new TField("AR", "Id"));

                TJoin Join_Depto = new TJoin(TTipoJoin.Left, "pl_departamentos", "DE");
                Join_Depto.Where(new TField("A", "Empresa"), OperadoresFiltros.Igual, new TField("DE", "Empresa"));
                Join_Depto.Where(new TField("A", "Area"), OperadoresFiltros.Igual, new TField("DE", "Area"));
                Join_Depto.Where(new TField("A", "Depto"), OperadoresFiltros.Igual, new TField("DE", "Id"));


                TJoin Join_Seccion = new TJoin(TTipoJoin.Left, "pl_secciones", "SE");
                Join_Seccion.Where(new TField("A", "Empresa"), OperadoresFiltros.Igual, new TField("SE", "Empresa"));
                Join_Seccion.Where(new TField("A", "Area"), OperadoresFiltros.Igual, new TField("SE", "Area"));
                Join_Seccion.Where(new TField("A", "Depto"), OperadoresFiltros.Igual, new TField("SE", "Depto"));
                Join_Seccion.Where(new TField("A", "Seccion"), OperadoresFiltros.Igual, new TField("SE", "Id"));

                TJoin Join_Oficina = new TJoin(TTipoJoin.Left, "pl_oficinas", "O");
                Join_Oficina.Where(new TField("A", "Empresa"), OperadoresFiltros.Igual, new TField("O", "Empresa"));
                Join_Oficina.Where(new TField("A", "Area"), OperadoresFiltros.Igual, new TField("O", "Area"));
                Join_Oficina.Where(new TField("A", "Depto"), OperadoresFiltros.Igual, new TField("O", "Depto"));
                Join_Oficina.Where(new TField("A", "Seccion"), OperadoresFiltros.Igual, new TField("O", "Seccion"));
                Join_Oficina.Where(new TField("A", "Oficina"), OperadoresFiltros.Igual, new TField("O", "id"));



                TQuery Consulta = new TQuery(_Transaccion.Conexion);
                // Builds the composite key by casting each level to varchar and joining them with
                // dashes, nested left to right; area 1, department 2, section 3 and office 4 give
                // 1-2-3-4. The alias is lower-case here while LlenaRegistroUbicacionJefe reads
                // Ubicacion_id, which works because DataTable column lookup by name falls back to
                // a case-insensitive match.
                Consulta.Selected(new TConcat(new TConcat(new TConcat(new TCast(new TField("A", "Area"), TypeField.Varchar),
                                    new TCast(new TField("A", "Depto"), TypeField.Varchar), "-"),
                                    new TCast(new TField("A", "Seccion"), TypeField.Varchar), "-"),
                                    new TCast(new TField("A", "Oficina"), TypeField.Varchar), "ubicacion_id", "-"));

                Consulta.Selected(new TField("A", "Empresa"));
                Consulta.Selected(new TField("A", "Empleado"));

                // The same nesting over the four catalog descriptions builds the display name,
                // area description first and office description last, separated by dashes.
                Consulta.Selected(new TConcat(new TConcat(new TConcat(new TField("AR", "Descripcion"), new TField("DE", "Descripcion"), "-"),
                                    new TField("SE", "Descripcion"), "-"), new TField("O", "Descripcion"), "Ubicacion_Nombre", "-"));


                Consulta.Selected(new TField("A", "Area", "AreaId"));
                Consulta.Selected(new TField("A", "Depto", "DeptoId"));
                Consulta.Selected(new TField("A", "Seccion", "SeccionId"));
                Consulta.Selected(new TField("A", "Oficina", "OficinaId"));

                Consulta.From(new TFrom("PL_Empleados_Ubicacion", "A", true));
                Consulta.From(Join_Areas);
                Consulta.From(Join_Depto);
                Consulta.From(Join_Seccion);
                Consulta.From(Join_Oficina);


                Consulta.Where(new TField("A", "Empresa"), OperadoresFiltros.Igual, new TValue(pEmpresa));
                Consulta.Where(new TField("A", "Empleado"), OperadoresFiltros.Igual, new TValue(pEmpleado));
                // Sorted by the computed Ubicacion_Nombre alias, passed with an empty table prefix
                // because it is not a column of any joined table.
                Consulta.OrdenBy(new TField("", "Ubicacion_Nombre"));

                if (Consulta.Open())
                {
                    // A successful query with no rows leaves the list empty and adds no MsgError
                    // entry, which is how callers tell "nothing found" from a failure.
                    if (Consulta.RowCount > 0)
                    {
                        foreach (DataRow item in Consulta.Data.Rows)
                        {
                            _registro = new TRegUbicaciones();
                            LlenaRegistroUbicacionJefe(_registro, item);
                            _Lista.Add(_registro);
                        }
                    }
                }
                else
                {
                    _registro = new TRegUbicaciones();
                    _registro.MsgError = Consulta.MSG_Error;
                    _Lista.Add(_registro);
                }
            }
            catch (Exception e)
            {
                // Clearing drops any rows mapped before the exception, so partial data is never
                // returned together with the error entry.
                _Lista.Clear();
                _registro = new TRegUbicaciones();
                _registro.MsgError = e.Message;
                _Lista.Add(_registro);
            }

            return _Lista;
        }

        /// <summary>
        /// Listado de los empleados que reportan al jefe
        /// </summary>
        /// <param name="pEmpresa"></param>
        /// <param name="pEmpleado"></param>
        /// <returns></returns>
        public List<TRegEmpleadosJefe> List_EmpleadosJefe(int pEmpresa, int pEmpleado)
        {
            List<TRegEmpleadosJefe> _Lista = new List<TRegEmpleadosJefe>();
            TRegEmpleadosJefe _registro;

            try
            {
                TQuery Consulta = new TQuery(_Transaccion.Conexion);
                Consulta.Selected(new TField("A", "Empresa", "Empresa"));
                Consulta.Selected(new TField("A", "Empleado", "Empleado"));
                Consulta.Selected(new TField("A", "Nombre", "Nombre"));
                Consulta.Selected(new TField("A", "Apellido1", "Apellido1"));
                Consulta.Selected(new TField("A", "Apellido2", "Apellido2"));

                Consulta.From(new TFrom("PL_Empleados", "A", true));

                Consulta.Where(new TField("A", "Empresa"), OperadoresFiltros.Igual, new TValue(pEmpresa));
                // Direct reports are the employees of the same company whose ReportaAJefe holds
                // the supervisor's employee number; only rows with Estado A are kept, ordered by
                // employee number.
                Consulta.Where(new TField("A", "ReportaAJefe"), OperadoresFiltros.Igual, new TValue(pEmpleado));
                Consulta.Where(new TField("A", "Estado"), OperadoresFiltros.Igual, new TValue("A"));


                Consulta.OrdenBy(new TField("", "Empleado"));

                if (Consulta.Open())
                {
                    if (Consulta.RowCount > 0)
                    {
                        foreach (DataRow item in Consulta.Data.Rows)
                        {
                            _registro = new TRegEmpleadosJefe();
                            LlenaRegistroEmpleadoJefe(_registro, item);
                            _Lista.Add(_registro);
                        }
                    }
                }
                else
                {
                    _registro = new TRegEmpleadosJefe();
                    _registro.MsgError = Consulta.MSG_Error;
                    _Lista.Add(_registro);
                }
            }
            catch (Exception e)
            {
                _Lista.Clear();
                _registro = new TRegEmpleadosJefe();
                _registro.MsgError = e.Message;
                _Lista.Add(_registro);
            }

            return _Lista;
        }



        /// <summary>
        /// Obtiene la lista de solicitudes de la jefatura por empresa, empleado, rango de fechas y tipo
        /// </summary>
        public List<TRegAutogestionJefe> List(int pEmpresa, int pEmpleado, string pFechaDesde, string pFechaHasta, string pTipoSolicitud)
        {
            List<TRegAutogestionJefe> _Lista = new List<TRegAutogestionJefe>();
            TRegAutogestionJefe _registro;

            try
            {
                // Returns the requests addressed to the supervisor through Empleado_Jefe within a
                // date range, newest first, joined to the requesting employee's row for name,
                // location and available vacation days.
                TQuery Consulta = new TQuery(_Transaccion.Conexion);
                Consulta.Selected(new TField("A", "Gestion_id"));
                Consulta.Selected(new TField("A", "Empresa"));
                Consulta.Selected(new TField("A", "Empleado"));
                Consulta.Selected(new TField("A", "Gestion_Tipo"));
                Consulta.Selected(new TField("A", "Gestion_SubTipo"));
                Consulta.Selected(new TField("A", "Gestion_DiasSolicitado"));
                Consulta.Selected(new TField("A", "Gestion_FechaDesde"));
                Consulta.Selected(new TField("A", "Gestion_FechaHasta"));
                Consulta.Selected(new TField("A", "Gestion_FechaSolicitud"));
                Consulta.Selected(new TField("A", "Gestion_Comentario"));
                Consulta.Selected(new TField("A", "Gestion_Estado"));
                Consulta.Selected(new TField("A", "Gestion_FecActualizacion"));
                // The requesting employee's DiasVac is exposed as Gestion_DiasDisponibles, which
                // LlenaRegistro reads as a decimal.
                Consulta.Selected(new TField("E", "DiasVac", "Gestion_DiasDisponibles"));

                // Raw SQL passed through an empty alias. This uses the employee's current location
                // columns from PL_Empleados, while UbicacionAutogestion below uses the location
                // stored on the request, so the two values can differ.
                Consulta.Selected(new TField("", "dbo.FPL_Ubicacion(E.Empresa, E.Area, E.Depto, E.Seccion, E.Oficina)", "EmpleadoUbicacion"));
                Consulta.Selected(new TField("A", "Gestion_Comentario", "EmpleadoPuesto"));


                Consulta.Selected(new TField("", "dbo.FPL_Ubicacion(E.Empresa, A.Area, A.Depto, A.Seccion, A.Oficina)", "UbicacionAutogestion"));

                // Nombre, Apellido1 and Apellido2 are right-trimmed and joined with single spaces
                // into EmpleadoNombre.
                Consulta.Selected(new TConcat(new TConcat(new TField("", "rtrim(Nombre)"), new TField("", "rtrim(Apellido1)"), " "), new TField("", "rtrim(Apellido2)"), "EmpleadoNombre", " "));

                // Constant columns: LlenaRegistro requires Anterior, siguiente and Pendiente to
                // exist, so they are supplied as 0. With Pendiente 0, every record from this query
                // is mapped as pending.
                Consulta.Selected(new TCast(new TValue("0"), TypeField.Int, "Anterior"));
                Consulta.Selected(new TCast(new TValue("0"), TypeField.Int, "siguiente"));
                Consulta.Selected(new TValue(0, "Pendiente"));

                Consulta.From(new TFrom("RH_Autogestion_Jefe", "A", true));
                // Both tables are listed in FROM and linked by the Empresa and Empleado equalities
                // further down, so a request whose employee is missing from PL_Empleados is left
                // out.
                Consulta.From(new TFrom("PL_Empleados", "E", true));


                Consulta.Where(new TField("A", "Empresa"), OperadoresFiltros.Igual, new TValue(pEmpresa));
                Consulta.Where(new TField("A", "Empleado_Jefe"), OperadoresFiltros.Igual, new TValue(pEmpleado));

                Consulta.Where(new TField("A", "Gestion_FechaSolicitud"), OperadoresFiltros.MayorOIgual, new TValue(pFechaDesde));
                // The upper bound is pFechaHasta plus one day with a strict less-than, so the
                // whole last day counts. A request made late in the evening of pFechaHasta
                // matches; one at midnight of the following day does not.
                Consulta.Where(new TField("A", "Gestion_FechaSolicitud"), OperadoresFiltros.Menor, new TDateADD(new TValue(pFechaHasta), new TValue(1), PartOfDate.DD, ""));

                // Requests in state EL, which Delete sets, and in state AN are never listed.
                Consulta.Where(new TField("A", "Gestion_Estado"), OperadoresFiltros.Diferente, new TValue("EL"));
                Consulta.Where(new TField("A", "Gestion_Estado"), OperadoresFiltros.Diferente, new TValue("AN"));

                Consulta.Where(new TField("E", "Empresa"), OperadoresFiltros.Igual, new TField("A", "Empresa"));
                Consulta.Where(new TField("E", "Empleado"), OperadoresFiltros.Igual, new TField("A", "Empleado"));

                // TO applies no type filter. COS and COL both restrict to type CO with a subtype
                // derived from the code. Any other code is compared directly with Gestion_Tipo.
                switch (pTipoSolicitud)
                {
                    case "TO":
                        //No se agrega el filtro
                        break;
                    case "COS":
                    case "COL":
                        Consulta.Where(new TField("A", "Gestion_Tipo"), OperadoresFiltros.Igual, new TValue("CO"));
                        // Substring(2, 1) takes the third character, so COS filters subtype CS and
                        // COL filters subtype CL.
                        Consulta.Where(new TField("A", "Gestion_SubTipo"), OperadoresFiltros.Igual, new TValue("C" + pTipoSolicitud.Substring(2, 1)));
                        break;
                    default:
                        Consulta.Where(new TField("A", "Gestion_Tipo"), OperadoresFiltros.Igual, new TValue(pTipoSolicitud));
                        break;
                }


                Consulta.OrdenBy(new TField("A", "Gestion_FechaSolicitud"), TipoOrden.Descendente);

                if (Consulta.Open())
                {
                    if (Consulta.RowCount > 0)
                    {
                        foreach (DataRow item in Consulta.Data.Rows)
                        {
                            _registro = new TRegAutogestionJefe();
                            // Passing true makes LlenaRegistro also read EmpleadoUbicacion,
                            // EmpleadoPuesto and EmpleadoNombre, which this query selects.
                            LlenaRegistro(_registro, item, true);
                            _Lista.Add(_registro);
                        }
                    }
                }
                else
                {
                    _registro = new TRegAutogestionJefe();
                    _registro.MsgError = Consulta.MSG_Error;
                    _Lista.Add(_registro);
                }
            }
            catch (Exception e)
            {
                _Lista.Clear();
                _registro = new TRegAutogestionJefe();
                _registro.MsgError = e.Message;
                _Lista.Add(_registro);
            }

            return _Lista;
        }


        /// <summary>
        /// Obtiene la lista de aprobaciones pendientes de la jefatura
        /// </summary>
        public List<TRegAutogestionJefe> ListAprobacionesPendientesJefe(int pEmpresa, int pEmpleado, string pFechaDesde, string pFechaHasta, string pTipoSolicitud)
        {
            List<TRegAutogestionJefe> _Lista = new List<TRegAutogestionJefe>();
            TRegAutogestionJefe _registro;

            try
            {
                // Filtering is done by the stored procedure. Parameters are positional, so their
                // order here must match its signature; the sixth is sent as the string true.
                TStoreProcedure Consulta = new TStoreProcedure(_Transaccion.Conexion);
                Consulta.SpName = "RH_ListaAprobacionesPendientesJefe";
                Consulta.ResultData = true;
                Consulta.Param(new TValue(pEmpresa));
                Consulta.Param(new TValue(pEmpleado));
                Consulta.Param(new TValue(pFechaDesde));
                Consulta.Param(new TValue(pFechaHasta));
                Consulta.Param(new TValue(pTipoSolicitud));
                Consulta.Param(new TValue("true"));

                if (Consulta.Execute())
                {
                    // Rows are mapped only when RowAfected is above zero. Each goes through
                    // LlenaRegistro with employee data, so the procedure's result must contain
                    // every column LlenaRegistro reads, including Pendiente, Anterior, siguiente
                    // and the three employee columns.
                    if (Consulta.RowAfected > 0)
                    {
                        foreach (DataRow item in Consulta.Data.Rows)
                        {
                            _registro = new TRegAutogestionJefe();
                            LlenaRegistro(_registro, item, true);
                            _Lista.Add(_registro);
                        }
                    }
                }
                else
                {
                    _registro = new TRegAutogestionJefe();
                    _registro.MsgError = Consulta.MSG_Error;
                    _Lista.Add(_registro);
                }
            }
            catch (Exception e)
            {
                _Lista.Clear();
                _registro = new TRegAutogestionJefe();
                _registro.MsgError = e.Message;
                _Lista.Add(_registro);
            }
            return _Lista;
        }

        /// <summary>
        /// Obtiene el histórico de aprobaciones de la jefatura
        /// </summary>
        public List<TRegAutogestionJefe> ListAprobacionesHistoricosJefe(int pEmpresa, int pEmpleado, string pFechaDesde, string pFechaHasta, string pTipoSolicitud, string pEstado)
        {
            List<TRegAutogestionJefe> _Lista = new List<TRegAutogestionJefe>();
            TRegAutogestionJefe _registro;

            try
            {
                // Same positional call as ListAprobacionesPendientesJefe, except that pEstado
                // takes the sixth place instead of the fixed true, so the procedure can filter the
                // history by state.
                TStoreProcedure Consulta = new TStoreProcedure(_Transaccion.Conexion);
                Consulta.SpName = "RH_ListaAprobacionesHistoricosJefe";
                Consulta.ResultData = true;
                Consulta.Param(new TValue(pEmpresa));
                Consulta.Param(new TValue(pEmpleado));
                Consulta.Param(new TValue(pFechaDesde));
                Consulta.Param(new TValue(pFechaHasta));
                Consulta.Param(new TValue(pTipoSolicitud));
                Consulta.Param(new TValue(pEstado));

                if (Consulta.Execute())
                {
                    if (Consulta.RowAfected > 0)
                    {
                        foreach (DataRow item in Consulta.Data.Rows)
                        {
                            _registro = new TRegAutogestionJefe();
                            LlenaRegistro(_registro, item, true);
                            _Lista.Add(_registro);
                        }
                    }
                }
                else
                {
                    _registro = new TRegAutogestionJefe();
                    _registro.MsgError = Consulta.MSG_Error;
                    _Lista.Add(_registro);
                }
            }
            catch (Exception e)
            {
                _Lista.Clear();
                _registro = new TRegAutogestionJefe();
                _registro.MsgError = e.Message;
                _Lista.Add(_registro);
            }
            return _Lista;
        }

        /// <summary>
        /// Returns the approval trail stored in RH_Autogestion_Jefe_Aprobaciones for one request,
        /// using the same single-error-record convention as the other list methods.
        /// </summary>
        public List<TRegAutogestionAprobacionesJefe> ListAprobacionesJefe(int pGestion_id)
        {
            List<TRegAutogestionAprobacionesJefe> _Lista = new List<TRegAutogestionAprobacionesJefe>();
            TRegAutogestionAprobacionesJefe _registro;

            try
            {
                // A left join keeps approval entries that have no matching employee. When the
                // concatenated name comes back null, TIsNull substitutes the label Módulo RH.
                TJoin Join_Empleados = new TJoin(TTipoJoin.Left, "PL_Empleados", "E");
                Join_Empleados.Where(new TField("A", "Empresa"), OperadoresFiltros.Igual, new TField("E", "Empresa"));
                Join_Empleados.Where(new TField("A", "Empleado"), OperadoresFiltros.Igual, new TField("E", "Empleado"));

                TQuery Consulta = new TQuery(_Transaccion.Conexion);
                Consulta.Selected(new TField("A", "Gestion_id"));
                Consulta.Selected(new TField("A", "Empresa"));
                Consulta.Selected(new TField("A", "Empleado"));
                Consulta.Selected(new TField("A", "Gestion_Fecha"));
                Consulta.Selected(new TField("A", "Gestion_Comentario"));
                Consulta.Selected(new TField("A", "Gestion_Estado"));
                Consulta.Selected(new TIsNull(new TConcat(new TConcat(new TField("", "rtrim(Nombre)"), new TField("", "rtrim(Apellido1)"), " "), new TField("", "rtrim(Apellido2)"), "EmpleadoNombre", " "), new TValue("Módulo RH"), "EmpleadoNombre"));

                Consulta.From(new TFrom("RH_Autogestion_Jefe_Aprobaciones", "A", true));
                Consulta.From(Join_Empleados);

                Consulta.Where(new TField("A", "Gestion_id"), OperadoresFiltros.Igual, new TValue(pGestion_id));

                if (Consulta.Open())
                {
                    if (Consulta.RowCount > 0)
                    {
                        foreach (DataRow item in Consulta.Data.Rows)
                        {
                            _registro = new TRegAutogestionAprobacionesJefe();
                            // Taken from the argument rather than the row; the two are equal
                            // because the query filters on Gestion_id.
                            _registro.Gestion_id = pGestion_id;
                            _registro.Empresa = item.Field<int>("Empresa");
                            _registro.Empleado = item.Field<int>("Empleado");
                            _registro.Gestion_Fecha = item.Field<DateTime>("Gestion_Fecha");
                            _registro.Gestion_Comentario = item.Field<String>("Gestion_Comentario");
                            _registro.Gestion_Estado = item.Field<String>("Gestion_Estado");
                            _registro.EmpleadoNombre = item.Field<string>("EmpleadoNombre");
                            _Lista.Add(_registro);
                        }
                    }
                }
                else
                {
                    _registro = new TRegAutogestionAprobacionesJefe();
                    _registro.MsgError = Consulta.MSG_Error;
                    _Lista.Add(_registro);
                }
            }
            catch (Exception e)
            {
                _Lista.Clear();
                _registro = new TRegAutogestionAprobacionesJefe();
                _registro.MsgError = e.Message;
                _Lista.Add(_registro);
            }

            return _Lista;
        }

        #region ListKey
        /// <summary>
        /// Llena KeyList de Salida
        /// </summary>
        /// <param name="pGestion_id"></param>
        public void ListKey(int pGestion_id)
        {
            try
            {
                // Loads one request by id into cols instead of returning it. The inner link to
                // Pl_Empleados means a request without an employee row gives no rows and the
                // not-found message.
                TQuery Consulta = new TQuery(_Transaccion.Conexion);
                Consulta.Selected(new TField("A", "Gestion_id"));
                Consulta.Selected(new TField("A", "Empresa"));
                Consulta.Selected(new TField("A", "Empleado"));
                Consulta.Selected(new TField("A", "Empleado_Jefe"));
                Consulta.Selected(new TField("A", "Gestion_Tipo"));
                Consulta.Selected(new TField("A", "Gestion_SubTipo"));
                Consulta.Selected(new TField("A", "Gestion_DiasSolicitado"));
                Consulta.Selected(new TField("A", "Gestion_FechaDesde"));
                Consulta.Selected(new TField("A", "Gestion_FechaHasta"));
                Consulta.Selected(new TField("A", "Gestion_FechaSolicitud"));
                Consulta.Selected(new TField("A", "Gestion_Comentario"));
                Consulta.Selected(new TField("A", "Gestion_Estado"));
                Consulta.Selected(new TField("A", "Gestion_FecActualizacion"));
                Consulta.Selected(new TField("E", "DiasVac", "Gestion_DiasDisponibles"));

                Consulta.Selected(new TValue(0, "siguiente")); //Debe ir antes del campo de la ubicación
                Consulta.Selected(new TValue(0, "Anterior"));
                Consulta.Selected(new TValue(0, "Pendiente"));


                // Only the request's own location is selected, not the employee name, location or
                // puesto columns, so LlenaRegistro is called below without pDatosEmpleado.
                Consulta.Selected(new TField("", "dbo.FPL_Ubicacion(E.Empresa, A.Area, A.Depto, A.Seccion, A.Oficina)", "UbicacionAutogestion"));


                Consulta.From(new TFrom("RH_Autogestion_Jefe", "A", true));
                Consulta.From(new TFrom("Pl_Empleados", "E", true));


                Consulta.Where(new TField("A", "Gestion_id"), OperadoresFiltros.Igual, new TValue(pGestion_id));
                Consulta.Where(new TField("A", "Empresa"), OperadoresFiltros.Igual, new TField("E", "Empresa"));
                Consulta.Where(new TField("A", "Empleado"), OperadoresFiltros.Igual, new TField("E", "Empleado"));

                if (Consulta.Open())
                {
                    if (Consulta.RowCount > 0)
                    {
                        // Only the first row is mapped. On any failure the message goes to
                        // cols.MsgError, not to the inherited MsgError that the write methods use.
                        this.LlenaRegistro(cols, Consulta.Data.Rows[0]);
                    }
                    else
                    {
                        cols.MsgError = "No se encontró el registro";
                    }
                }
                else
                {
                    cols.MsgError = Consulta.MSG_Error;
                }
            }
            catch (Exception e)
            {
                cols.MsgError = e.Message;
            }
        }
        #endregion


        /// <summary>
        /// Inserta un registro
        /// </summary>
        /// <returns></returns>
        public bool Insert(int pEmpresa, int pEmpleado, string pTipoSolicitud, string pSubTipoSolicitud,
                            decimal pDiasSolicitados, string pFechaDesde, string pFechaHasta, string pComentario,
                            int pArea, int pDepto, int pSeccion, int pOficina, int pEmpleadoSolicitud, string pUsuario)
        {
            bool _return = false;

            try
            {
                // pEmpleadoSolicitud is stored as the requesting employee and pEmpleado as
                // Empleado_Jefe. List later finds this request when called with that same
                // pEmpleado.
                TInsert Operacion = new TInsert(_Transaccion.Conexion);
                Operacion.Table = "RH_Autogestion_Jefe";

                Operacion.Into("Empresa", new TValue(pEmpresa));
                Operacion.Into("Empleado", new TValue(pEmpleadoSolicitud));
                Operacion.Into("Gestion_Tipo", new TValue(pTipoSolicitud));
                Operacion.Into("Gestion_SubTipo", new TValue(pSubTipoSolicitud));
                Operacion.Into("Gestion_DiasSolicitado", new TValue(pDiasSolicitados));
                Operacion.Into("Gestion_FechaDesde", new TValue(pFechaDesde));
                Operacion.Into("Gestion_FechaHasta", new TValue(pFechaHasta));
                // The request date comes from TGetDate rather than a value from the caller; the
                // List date-range filter compares against this column.
                Operacion.Into("Gestion_FechaSolicitud", new TGetDate());
                Operacion.Into("Gestion_Comentario", new TValue(pComentario));
                // Type CO is stored already approved as AP; every other type starts pending as PE.
                Operacion.Into("Gestion_Estado", new TValue(pTipoSolicitud == "CO" ? "AP" : "PE"));

                Operacion.Into("Area", new TValue(pArea));
                Operacion.Into("Depto", new TValue(pDepto));
                Operacion.Into("Seccion", new TValue(pSeccion));
                Operacion.Into("Oficina", new TValue(pOficina));

                Operacion.Into("Empleado_Jefe", new TValue(pEmpleado));
                // The requested days are written to both Gestion_DiasSolicitado and
                // Gestion_DiasSolicitadoJefe, so both start with the same value.
                Operacion.Into("Gestion_DiasSolicitadoJefe", new TValue(pDiasSolicitados));

                Operacion.Into("Usuario_Modifica", new TValue(pUsuario));


                if (Operacion.Execute())
                {
                    _return = true;
                }
                else
                {
                    // Failure does not throw: false is returned and the reason is left in the
                    // inherited MsgError. No rollback is issued here.
                    MsgError = Operacion.MSG_Error;
                }
            }
            catch (Exception e)
            {
                MsgError = e.Message;
            }

            return _return;
        }

        /// <summary>
        /// Marca como eliminado el registro con el id de gestión indicado
        /// </summary>
        /// <returns></returns>
        public bool Delete(int pGestion_id)
        {
            bool _return = false;

            try
            {
                // Soft delete: the row stays and Gestion_Estado becomes EL, which both List and
                // ConsultaDiasVacacionesRH exclude. The return value depends only on whether
                // Execute succeeds.
                TUpdate Operacion = new TUpdate(_Transaccion.Conexion);
                Operacion.Table = "RH_Autogestion_Jefe";
                Operacion.SetValue("Gestion_Estado", new TValue("EL"));
                Operacion.Where(new TField("Gestion_id"), OperadoresFiltros.Igual, new TValue(pGestion_id));

                if (Operacion.Execute())
                {
                    _return = true;
                }
                else
                {
                    MsgError = Operacion.MSG_Error;
                }
            }
            catch (Exception e)
            {
                MsgError = e.Message;
            }

            return _return;
        }

        /// <summary>
        /// Apruebo o rechaza una solicitud desde la jefatura
        /// </summary>
        /// <returns></returns>
        public bool AprobarRechazarJefe(int pGestion_id, int pEmpresa, int pEmpleado, string pComentario, string pEstado, int pDiaHoraAplicar)
        {
            bool _return = false;

            try
            {

                // The approval or rejection is applied entirely by RH_AplicarGestionJefatura. Its
                // positional parameters are company, employee, request id, the fixed code HO, the
                // new state, pDiaHoraAplicar and the comment. ResultData is false since no rows
                // are mapped here.
                TStoreProcedure Operacion = new TStoreProcedure(_Transaccion.Conexion);
                Operacion.SpName = "RH_AplicarGestionJefatura";
                Operacion.ResultData = false;

                Operacion.Param(new TValue(pEmpresa));
                Operacion.Param(new TValue(pEmpleado));
                Operacion.Param(new TValue(pGestion_id));
                Operacion.Param(new TValue("HO"));
                Operacion.Param(new TValue(pEstado));
                Operacion.Param(new TValue(pDiaHoraAplicar));
                Operacion.Param(new TValue(pComentario));

                if (Operacion.Execute())
                {
                    _return = true;
                }
                else
                {
                    // A failed Execute is turned into an exception so both kinds of failure reach
                    // the same catch. That catch rolls back the shared _Transaccion before
                    // recording the message; it is the only place in this class that calls
                    // RollBack.
                    throw new Exception(Operacion.MSG_Error);
                }
            }
            catch (Exception e)
            {
                _Transaccion.RollBack();
                MsgError = e.Message;
            }

            return _return;
        }

        /// <summary>
        /// Consulta los días de vacaciones pendientes en RH
        /// </summary>
        public decimal ConsultaDiasVacacionesRH(int pEmpleado, int pEmpresa)
        {
            // Sums the day counts of the employee's requests in any state other than FI, RE and
            // EL, treating a null count as 0.0. Parameters are employee first, then company. A
            // failed Open or any exception yields 0, the same value as an employee with no open
            // days.
            decimal retorno = 0;

            try
            {
                TQuery Consulta = new TQuery(_Transaccion.Conexion);

                Consulta.Selected(new TSum(new TIsNull(new TField("Gestion_DiasSolicitado"), new TValue("0.0")), "Total"));
                Consulta.From(new TFrom("RH_Autogestion_Jefe", true));
                Consulta.Where(new TField("Empresa"), OperadoresFiltros.Igual, new TValue(pEmpresa));
                Consulta.Where(new TField("Empleado"), OperadoresFiltros.Igual, new TValue(pEmpleado));
                Consulta.Where(new TField("Gestion_Estado"), OperadoresFiltros.Diferente, new TValue("FI"));
                Consulta.Where(new TField("Gestion_Estado"), OperadoresFiltros.Diferente, new TValue("RE"));
                Consulta.Where(new TField("Gestion_Estado"), OperadoresFiltros.Diferente, new TValue("EL"));

                if (Consulta.Open())
                {
                    if (Consulta.RowCount > 0)
                    {
                        // When no request matches, the sum itself comes back as DBNull.
                        // Field<decimal> then throws, and the catch returns 0.
                        retorno = Consulta.Data.Rows[0].Field<decimal>("Total");
                    }
                    else
                    {
                        retorno = 0;
                    }
                }
            }
            catch (Exception)
            {
                retorno = 0;
            }

            return retorno;
        }

        /// <summary>
        /// Llena registro
        /// </summary>
        /// <param name="Registro"></param>
        /// <param name="item"></param>
        private void LlenaRegistro(TRegAutogestionJefe Registro, DataRow item, bool pDatosEmpleado = false)
        {
            // Field<T> throws when a column's type differs from T, or when a value-type column
            // such as the DateTime and decimal fields holds DBNull. Every source query must
            // therefore supply these columns with exactly these types; Gestion_id must be a long.
            Registro.Gestion_id = item.Field<long>("Gestion_id");
            Registro.Empresa = item.Field<int>("Empresa");
            Registro.Empleado = item.Field<int>("Empleado");
            Registro.Empleado_Jefe = item.Field<int>("Empleado");            
            Registro.Gestion_Tipo = item.Field<string>("Gestion_Tipo");
            Registro.Gestion_SubTipo = item.Field<string>("Gestion_SubTipo");
            Registro.Gestion_DiasSolicitado = item.Field<decimal>("Gestion_DiasSolicitado");
            Registro.Gestion_FechaDesde = item.Field<DateTime>("Gestion_FechaDesde");
            Registro.Gestion_FechaHasta = item.Field<DateTime>("Gestion_FechaHasta");
            Registro.Gestion_FechaSolicitud = item.Field<DateTime>("Gestion_FechaSolicitud");
            Registro.Gestion_Comentario = item.Field<String>("Gestion_Comentario");
            Registro.Gestion_Estado = item.Field<String>("Gestion_Estado");
            Registro.Gestion_FecActualizacion = item.Field<DateTime>("Gestion_FecActualizacion");
            Registro.Gestion_DiasDisponibles = item.Field<decimal>("Gestion_DiasDisponibles");
            // Inverted flag: a Pendiente column of 0 maps to true and any other value to false.
            // The List and ListKey queries select 0, so their records always come out pending.
            Registro.Pendiente = item.Field<Int32>("Pendiente") == 0 ? true : false;

            Registro.Anterior_id = item.Field<int>("Anterior");
            Registro.Siguiente_id = item.Field<int>("siguiente");

            Registro.UbicacionAutogestion = item.Field<String>("UbicacionAutogestion");

            // Runs a separate query for each mapped row, so a list of fifty requests issues fifty
            // extra queries on the same connection.
            Registro.DiasVacacionesPendientesRH = ConsultaDiasVacacionesRH(Registro.Empleado, Registro.Empresa);
            
            // Only callers passing true have these columns in their result. ListKey's query lacks
            // them, and reading them there would throw because the columns do not exist.
            if (pDatosEmpleado)
            {
                Registro.EmpleadoUbicacion = item.Field<String>("EmpleadoUbicacion");
                Registro.EmpleadoPuesto = item.Field<String>("EmpleadoPuesto");                
                Registro.EmpleadoNombre = item.Field<String>("EmpleadoNombre");
            }

        }

        /// <summary>
        /// Llena registro
        /// </summary>
        /// <param name="Registro"></param>
        /// <param name="item"></param>
        private void LlenaRegistroUbicacionJefe(TRegUbicaciones Registro, DataRow item, bool pDatosEmpleado = false)
        {
            // Reads the dash-joined id and name built in List_UbicacionesJefe, together with the
            // four numeric level ids.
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
        /// Llena registro
        /// </summary>
        /// <param name="Registro"></param>
        /// <param name="item"></param>
        private void LlenaRegistroEmpleadoJefe(TRegEmpleadosJefe Registro, DataRow item, bool pDatosEmpleado = false)
        {
            // Copies the five columns selected by List_EmpleadosJefe; the names are read as
            // stored, without trimming.
            Registro.Empresa = item.Field<int>("Empresa");
            Registro.Empleado = item.Field<int>("Empleado");
            Registro.Nombre = item.Field<String>("Nombre");
            Registro.Apellido1 = item.Field<String>("Apellido1");
            Registro.Apellido2 = item.Field<String>("Apellido2");
                     
        }



        /// <summary>
        /// Función que valida que el diaas solicitados no sea mayor a los días pendientes de vacaiones
        /// </summary>
        /// <returns></returns>
        public TRegAutogestionJefe Autogestion_Valida_DiasSolicitadosJefe(Int32 pEmpresa, int pTipoPlanilla, String pFechaDesde, String pFechaHasta)
        {
            // Asks pl_DiasAplicar how many days apply for a company, payroll type and date range,
            // and returns that count in DiasSolicitados of a record.
            TRegAutogestionJefe _registro = new TRegAutogestionJefe();
            try
            {
                //Obtiene los días a aplicar o los días que va a rebajar para aplicar cuando son medios días
                TStoreProcedure Consulta = new TStoreProcedure(_Transaccion.Conexion);
                Consulta.SpName = "pl_DiasAplicar";
                Consulta.ResultData = true;
                Consulta.Param(new TValue(pEmpresa));
                Consulta.Param(new TValue(pTipoPlanilla));
                Consulta.Param(new TValue(string.Format("{0:yyyyMMdd}", pFechaDesde)));
                Consulta.Param(new TValue(string.Format("{0:yyyyMMdd}", pFechaHasta)));

                // If Execute fails without throwing, the record comes back carrying the
                // procedure's error in MsgError.
                if (Consulta.Execute())
                {
                    if (Consulta.RowAfected > 0)
                    {
                        foreach (DataRow item in Consulta.Data.Rows)
                        {
                            // The loop returns on its first row, so only the first row's Aplicar
                            // value, read as an int, is used.
                            _registro.DiasSolicitados = item.Field<Int32>("Aplicar");
                            return _registro;
                        }
                    }
                    else
                    {
                        // No rows gives a record with DiasSolicitados 0 and no MsgError, which
                        // callers cannot tell apart from a range that counts zero days.
                        _registro = new TRegAutogestionJefe();
                        _registro.DiasSolicitados = 0;
                        return _registro;
                    }
                }
                else
                {
                    _registro.MsgError = Consulta.MSG_Error;
                }
            }
            catch (Exception e)
            {
                // An exception replaces the record with a new one that carries only the message.
                _registro = new TRegAutogestionJefe();
                _registro.MsgError = e.Message;
                return _registro;
            }
            return _registro;
        }
    }
}
