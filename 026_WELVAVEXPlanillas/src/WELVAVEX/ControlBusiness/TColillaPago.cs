/*
 * Loads the header data for one employee's pay stub. A single query joins Pl_Empleados (alias I)
 * to its lookup tables, its payroll type and its company, and is filtered by company and employee.
 * The first row it returns is copied into the shared cols record. Callers read cols after
 * getInfoEncabezadoColilla returns true; when it returns false from the catch, cols.MsgError holds
 * the exception message. The constructor creates cols once, so each call overwrites its fields on
 * the same object.
 */
using System;
using System.Data;
using System.Linq;
using WELVAVEX.AccesoTablas;

namespace WELVAVEX.ControlBusiness
{
    public class TColillaPago : TManagerTable
    {

        /// <summary>
        /// Record that getInfoEncabezadoColilla fills; its fields keep their earlier values until a
        /// later successful read sets them again.
        /// </summary>
        public TRegColilla cols { get; set; }
        public string Desde { get; set; }
        public string Hasta { get; set; }

        public TColillaPago(Acceso_Generico pconexion) : base(pconexion)
        {
            cols = new TRegColilla();
        }

        public bool getInfoEncabezadoColilla(int empresa_id, int empleado_id, int tipoPlanilla)
        {
            try
            {
                TJoin joinArea = new TJoin(TTipoJoin.Left, "pl_Areas", "A");
                joinArea.Where(new TField("A", "id"), OperadoresFiltros.Igual, new TField("I", "Area"));

                TJoin joinDepto = new TJoin(TTipoJoin.Left, "pl_departamentos", "D");
                // Department, section, office and payroll type are matched on both the employee's
                // company and the id, while area, position, category, workday type and company are
                // matched on the id alone.
                joinDepto.Where(new TField("D", "empresa"), OperadoresFiltros.Igual, new TField("I", "empresa"));
                joinDepto.Where(new TField("D", "id"), OperadoresFiltros.Igual, new TField("I", "Depto"));

                TJoin joinSeccion = new TJoin(TTipoJoin.Left, "pl_secciones", "S");
                joinSeccion.Where(new TField("S", "empresa"), OperadoresFiltros.Igual, new TField("I", "empresa"));
                joinSeccion.Where(new TField("S", "id"), OperadoresFiltros.Igual, new TField("I", "Seccion"));

                TJoin joinOficina = new TJoin(TTipoJoin.Left, "pl_oficinas", "O");
                joinOficina.Where(new TField("O", "empresa"), OperadoresFiltros.Igual, new TField("I", "empresa"));
                joinOficina.Where(new TField("O", "id"), OperadoresFiltros.Igual, new TField("I", "oficina"));

                TJoin joinPuesto = new TJoin(TTipoJoin.Left, "pl_puestos", "P");
                joinPuesto.Where(new TField("P", "id"), OperadoresFiltros.Igual, new TField("I", "puesto"));

                TJoin joinCategoria = new TJoin(TTipoJoin.Left, "pl_categoria", "C");
                joinCategoria.Where(new TField("C", "id"), OperadoresFiltros.Igual, new TField("I", "categoria"));

                // Left outer joins keep the employee row when a lookup is missing; its null
                // description is taken as empty below.
                TJoin joinTipoPlanilla = new TJoin(TTipoJoin.Left, "PL_TipoPlanilla", "T");
                // The payroll type row supplies NumNomina and the period bounds Desde and Hasta
                // used for RangoFecha.
                joinTipoPlanilla.Where(new TField("T", "empresa"), OperadoresFiltros.Igual, new TField("I", "empresa"));
                joinTipoPlanilla.Where(new TField("T", "tipoplanilla"), OperadoresFiltros.Igual, new TField("I", "TipoPlanilla"));

                TJoin joinJornada = new TJoin(TTipoJoin.Left, "PL_TipoJornada", "J");
                joinJornada.Where(new TField("J", "id"), OperadoresFiltros.Igual, new TField("I", "TipoJornada"));

                TJoin joinEmpresa = new TJoin(TTipoJoin.Left, "Empresas", "EM");
                joinEmpresa.Where(new TField("EM", "id"), OperadoresFiltros.Igual, new TField("I", "Empresa"));

                TQuery qry = new TQuery(_Transaccion.Conexion);
                qry.Selected(new TField("I", "Empleado"));
                qry.Selected(new TField("I", "Empresa"));
                qry.Selected(new TField("I", "Fec_nacimiento"));

                qry.Selected(new TField("I", "cedula"));
                qry.Selected(new TField("I", "Profesion"));
                qry.Selected(new TField("A", "descripcion", "Area"));
                qry.Selected(new TField("D", "descripcion", "Departamento"));
                qry.Selected(new TField("S", "descripcion", "Seccion"));
                qry.Selected(new TField("O", "descripcion", "Oficina"));

                qry.Selected(new TField("T", "descripcion", "TipoPlanilla"));
                qry.Selected(new TField("T", "NumNomina"));
                qry.Selected(new TField("T", "Desde"));
                qry.Selected(new TField("T", "Hasta"));

                qry.Selected(new TField("P", "Descripcion", "Puesto"));
                qry.Selected(new TField("I", "SalarioBase"));
                qry.Selected(new TField("I", "SalHora"));
                qry.Selected(new TField("I", "DiasVac"));
                qry.Selected(new TField("I", "Nombre"));
                qry.Selected(new TField("I", "Apellido1"));
                qry.Selected(new TField("I", "Apellido2"));
                qry.Selected(new TField("EM", "Nombre", "EmpresaNombre"));
                // An empty alias emits the text as a raw SQL expression named Jornada; with
                // DiasPeriodo 15 and HorasPeriodo 120 it yields "15 Dias: o 120 Horas ", and each
                // cast to varchar(3) holds at most three digits.
                qry.Selected(new TField("", "cast(DiasPeriodo as varchar(3))  + ' Dias: o ' +  cast(HorasPeriodo as varchar(3)) + ' Horas '", "Jornada"));

                qry.From(new TFrom("Pl_Empleados", "I", true));
                qry.From(joinCategoria);
                qry.From(joinArea);
                qry.From(joinDepto);
                qry.From(joinOficina);
                qry.From(joinSeccion);
                qry.From(joinPuesto);
                qry.From(joinTipoPlanilla);
                qry.From(joinJornada);
                qry.From(joinEmpresa);

                // Both filters are equalities on the employee table, so at most the rows for this
                // company and employee pair come back.
                qry.Where(new TField("I", "empresa"), OperadoresFiltros.Igual, new TValue(empresa_id));
                qry.Where(new TField("I", "empleado"), OperadoresFiltros.Igual, new TValue(empleado_id));

                // When Open fails, the method returns false without setting cols.MsgError here.
                if (qry.Open())
                {
                    if (qry.RowCount > 0)
                    {
                        // Only the first row is read; any further rows from the joins are ignored.
                        cols.Empleado = qry.Data.Rows[0].Field<int>("Empleado");
                        cols.Cedula = qry.Data.Rows[0].Field<string>("cedula");
                        // Trim is called directly on name and surnames, so a null in any of them
                        // throws and the catch turns it into false with the exception text.
                        cols.Nombre = qry.Data.Rows[0].Field<string>("Nombre").Trim();
                        cols.Apellido1 = qry.Data.Rows[0].Field<string>("Apellido1").Trim();
                        cols.Apellido2 = qry.Data.Rows[0].Field<string>("Apellido2").Trim();
                        // Joins area, department, office and section as "A - D - O - S"; a null
                        // description is shown as empty.
                        cols.Ubicacion = (qry.Data.Rows[0].Field<string>("Area") ?? "").Trim() + " - " + (qry.Data.Rows[0].Field<string>("Departamento") ?? "").Trim() + " - " + (qry.Data.Rows[0].Field<string>("Oficina") ?? "").Trim() + " - " + (qry.Data.Rows[0].Field<string>("seccion") ?? "").Trim();
                        cols.SalarioBruto = qry.Data.Rows[0].Field<decimal>("SalarioBase");
                        cols.SalarioporHora = qry.Data.Rows[0].Field<decimal>("SalHora");
                        cols.Profesion = qry.Data.Rows[0].Field<string>("profesion");
                        cols.Puesto = (qry.Data.Rows[0].Field<string>("Puesto") ?? "").Trim();
                        // The lower-case names "diasvac", "profesion" and "seccion" still resolve,
                        // because DataRow column lookup falls back to a case-insensitive match.
                        cols.DiasVac = qry.Data.Rows[0].Field<decimal>("diasvac");
                        cols.Jornada = qry.Data.Rows[0].Field<string>("Jornada");
                        cols.EmpresaEncabezado = qry.Data.Rows[0].Field<string>("EmpresaNombre");
                        // Name and both surnames are joined untrimmed and with no separator,
                        // unlike the trimmed Nombre, Apellido1 and Apellido2 fields.
                        cols.EmpleadoEncabezado = qry.Data.Rows[0].Field<string>("Nombre") + qry.Data.Rows[0].Field<string>("Apellido1") + qry.Data.Rows[0].Field<string>("Apellido2");
                        // Field<DateTime> cannot hold null, so when no payroll type row matches,
                        // the left join leaves Desde null, the cast throws, and the method returns
                        // false.
                        cols.RangoFecha = qry.Data.Rows[0].Field<DateTime>("Desde").ToString("dd/MM/yyyy") + " al " + qry.Data.Rows[0].Field<DateTime>("Hasta").ToString("dd/MM/yyyy");
                        cols.NombrePlanilla = qry.Data.Rows[0].Field<string>("TipoPlanilla");
                        cols.NumNomina = qry.Data.Rows[0].Field<int>("NumNomina");


                        return true;
                    }
                    // Throwing here sends control to the catch below, which copies the message
                    // into cols.MsgError; MsgError on the manager is set as well.
                    MsgError = "No hay datos por mostrar";
                    throw new Exception(MsgError);
                }
                return false;
            }
            catch (Exception ex)
            {
                // All failures inside the try end here, with the message stored in cols.MsgError.
                cols.MsgError = ex.Message;
                return false;
            }
        }
    }
}
