/*
 * Loads an employee's self-service profile with the TQuery builder over the base class's
 * transaction connection. ConsultarInfoGeneral fills cols from one employee row joined to lookup
 * tables, then calls DarAntiguedad for a years-months-days seniority text,
 * ConsultaDiasVacacionesRH for the summed vacation days of matching requests, and DarJefeDirecto
 * for the supervisor's name and position. ConsultarContactosEmergencia and ConsultarDocumentos
 * work on their own and refill ListaContactos and ListaDocumentos. The bool methods catch
 * exceptions, copy the message into MsgError and return false, while the vacation sum returns 0
 * instead.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using WELVAVEX.AccesoDatos;
using WELVAVEX.AccesoTablas;
using WELVAVEX.Mensajes;
using WELVAVEX.Comunicaciones;

namespace WELVAVEX.Planillas
{
    /// <summary>
    /// Results live in public properties that each query overwrites. A failed ConsultarInfoGeneral
    /// leaves whatever an earlier successful call wrote into cols.
    /// </summary>
    public class TInfoGeneral : TManagerTable
    {
        /// <summary>
        /// Flat profile record filled field by field by ConsultarInfoGeneral and DarJefeDirecto.
        /// Within this class it is assigned only in the constructor.
        /// </summary>
        public TRegInfoGeneral cols { get; set; }
        public List<TRegContactosEmergencia> ListaContactos { get; set; }
        public List<TRegDocumentoEmpleado> ListaDocumentos { get; set; }
        public TInfoGeneral(Acceso_Generico pConexion)
            : base(pConexion)
        {
            cols = new TRegInfoGeneral();
            ListaContactos = new List<TRegContactosEmergencia>();
            ListaDocumentos = new List<TRegDocumentoEmpleado>();
            // Paths where Open returns false don't set MsgError. After a false result it may still
            // be empty or may hold an older message.
            MsgError = "";
        }
        /// <summary>
        /// Builds seniority text such as "2 años 2 meses 5 días " by walking dates backwards
        /// instead of subtracting. Example: today 2024-03-15 and hire date 2022-01-10 give 2 years,
        /// 2 months and 5 days. Parts equal to zero are left out, so a hire date within the same
        /// day gives "". Each part ends with a space.
        /// </summary>
        private string DarAntiguedad(DateTime pFechaIngreso)
        {
            String ttAntiguedad = "";
            DateTime vFechaIngreso = pFechaIngreso;
            DateTime vFechaActual = DateTime.Now;
            Int32 vMesSel = vFechaActual.Month;
            // Moves both dates back together until "now" lands on the last day of the previous
            // month, keeping the gap between them. In the example, 15 steps bring now to
            // 2024-02-29 and the hire date to 2021-12-26. Counting can then start from a month
            // end.
            while (vMesSel == vFechaActual.Month)
            {
                vFechaIngreso = vFechaIngreso.AddDays(-1);
                vFechaActual = vFechaActual.AddDays(-1);
            }
            Int32 vdy = 0;
            Int32 vdm = 0;
            Int32 vdd = 0;
            Int32 vAY = 0;
            Int32 vAM = 0;
            Int32 vAD = 0;
            Int32 vAYAnt = 0;
            // Counts how many times a whole year fits, stepping one year back per pass. AddYears
            // clamps Feb 29 to Feb 28. In the example the loop passes 2024-02-29, 2023-02-28 and
            // 2022-02-28, then stops at 2021-02-28, leaving vdy at 3.
            while (vFechaActual.CompareTo(vFechaIngreso) >= 0)
            {
                vdy = vdy + 1;
                vFechaActual = vFechaActual.AddYears(-1);
            }
            // The loop overshoots by one year, so this undoes the last step: now becomes
            // 2022-02-28 and vdy becomes 2.
            vFechaActual = vFechaActual.AddYears(1);
            vdy = vdy - 1;
            vMesSel = vFechaActual.Month;
            // Walks back one day at a time. Each time the month changes while still on or after
            // the hire date, it counts a month and restarts the day count. In the example,
            // crossing into January and into December gives vdm 2. The days 30 down to 26 of
            // December then bring vdd to 6 on the step that falls below the hire date.
            while (vFechaActual.CompareTo(vFechaIngreso) >= 0)
            {
                vdd = vdd + 1;
                vFechaActual = vFechaActual.AddDays(-1);
                
                if (vFechaActual.CompareTo(vFechaIngreso) >= 0 && vMesSel != vFechaActual.Month)
                {
                    vdm = vdm + 1;
                    vdd = 0;
                    vMesSel = vFechaActual.Month;
                }
            }
            // Reverses the final step that went past the hire date. vdd drops by one for the same
            // reason (6 becomes 5).
            vFechaActual = vFechaActual.AddDays(1);
            vdd = vdd - 1;

            TimeSpan span = vFechaActual.Subtract(vFechaIngreso);

            // Spanish singular or plural is chosen per part. Years, months and days are appended
            // in that order.
            if (vdy > 0)
            {
                if (vdy == 1)
                    ttAntiguedad = Convert.ToString(vdy) + " año ";
                else
                    ttAntiguedad = Convert.ToString(vdy) + " años ";
            }
            if (vdm > 0)
            {
                if (vdm == 1)
                    ttAntiguedad = ttAntiguedad + Convert.ToString(vdm) + " mes ";
                else
                    ttAntiguedad = ttAntiguedad + Convert.ToString(vdm) + " meses ";
            }
            if (vdd > 0)
            {
                if (vdd == 1)
                    ttAntiguedad = ttAntiguedad + Convert.ToString(vdd) + " día ";
                else
                    ttAntiguedad = ttAntiguedad + Convert.ToString(vdd) + " días ";
            }

            return ttAntiguedad;
        }
        /// <summary>
        /// Returns the total Gestion_DiasSolicitado for the employee's requests of type "VA" in the
        /// listed states, with null amounts counted as zero. It returns 0 when Open fails, when
        /// there are no rows, or on any exception, including a null Total that Field&lt;decimal&gt;
        /// can't convert. A real error therefore can't be told apart from having no days.
        /// </summary>
        public decimal ConsultaDiasVacacionesRH(Int32 pEmpleado, Int32 pEmpresa)
        {
            decimal xCant = 0.0m;
            //Saldo de vacaciones de RH
            try
            { 
                TQuery vQuery = new TQuery(_Transaccion.Conexion);
                vQuery.Selected(new TSum(new TIsNull(new TField("Gestion_DiasSolicitado"), new TValue("0.0")), "Total"));

                vQuery.From(new TFrom("RH_Autogestion", true));
                vQuery.Where(new TField("Empresa"), OperadoresFiltros.Igual, new TValue(pEmpresa));
                vQuery.Where(new TField("Empleado"), OperadoresFiltros.Igual, new TValue(pEmpleado));
                vQuery.Where(new TField("Gestion_Tipo"), OperadoresFiltros.Igual, new TValue("VA"));
                // The state set is passed as raw text with its own quotes and goes into the IN
                // list exactly as written.
                vQuery.Where(new TField("Gestion_Estado"), OperadoresFiltros.En, new TConjunto("'FI','RE','EL'"));

                if (vQuery.Open())
                {
                    if (vQuery.RowCount > 0)
                    {
                        xCant = vQuery.Data.Rows[0].Field<decimal>("Total");
                    }
                    else { xCant = 0; }
                }
            }
            catch (Exception)
            {
                xCant = 0;
            }
            return xCant;
        }
        /// <summary>
        /// Reads one employee's profile into cols and returns true only when a row is found and
        /// every field is read without an exception. Any null in a column read with Trim or a
        /// non-nullable Field&lt;T&gt; throws here. The catch then stores the message and leaves
        /// cols partly updated.
        /// </summary>
        public bool ConsultarInfoGeneral(Int32 pEmpresa, Int32 pEmpleado)
        {
            try
            {
                // The lookup tables are joined with LEFT joins, so the employee row still comes
                // back when an area, department, section, office, position, category, photo,
                // payroll type or clinical record is missing. Those descriptions then arrive as
                // null.
                TJoin vJoinArea = new TJoin(TTipoJoin.Left, "pl_Areas", "A");
                vJoinArea.Where(new TField("A", "id"), OperadoresFiltros.Igual, new TField("I", "Area"));

                TJoin vJoinDepto = new TJoin(TTipoJoin.Left, "pl_departamentos", "D");
                vJoinDepto.Where(new TField("D", "empresa"), OperadoresFiltros.Igual, new TField("I", "empresa"));
                vJoinDepto.Where(new TField("D", "id"), OperadoresFiltros.Igual, new TField("I", "Depto"));

                TJoin vJoinSeccion = new TJoin(TTipoJoin.Left, "pl_secciones", "S");
                vJoinSeccion.Where(new TField("S", "empresa"), OperadoresFiltros.Igual, new TField("I", "empresa"));
                vJoinSeccion.Where(new TField("S", "id"), OperadoresFiltros.Igual, new TField("I", "Seccion"));

                TJoin vJoinOficina = new TJoin(TTipoJoin.Left, "pl_oficinas", "O");
                vJoinOficina.Where(new TField("O", "empresa"), OperadoresFiltros.Igual, new TField("I", "empresa"));
                vJoinOficina.Where(new TField("O", "id"), OperadoresFiltros.Igual, new TField("I", "oficina"));

                TJoin vJoinPuesto = new TJoin(TTipoJoin.Left, "pl_puestos", "P");
                vJoinPuesto.Where(new TField("P", "id"), OperadoresFiltros.Igual, new TField("I", "puesto"));

                TJoin vJoinCategoria = new TJoin(TTipoJoin.Left, "pl_categoria", "C");
                vJoinCategoria.Where(new TField("C", "id"), OperadoresFiltros.Igual, new TField("I", "categoria"));

                TJoin vJoinFoto = new TJoin(TTipoJoin.Left, "PL_FotoEmpleado", "F");
                vJoinFoto.Where(new TField("F", "empresa"), OperadoresFiltros.Igual, new TField("I", "empresa"));
                vJoinFoto.Where(new TField("F", "empleado"), OperadoresFiltros.Igual, new TField("I", "empleado"));

                TJoin vJoinTPlanilla = new TJoin(TTipoJoin.Left, "PL_TipoPlanilla", "T");
                vJoinTPlanilla.Where(new TField("T", "empresa"), OperadoresFiltros.Igual, new TField("I", "empresa"));
                vJoinTPlanilla.Where(new TField("T", "tipoplanilla"), OperadoresFiltros.Igual, new TField("I", "TipoPlanilla"));

                TJoin vJoinDatosClinicos = new TJoin(TTipoJoin.Left, "PL_Empleados_Salud_Datos_Clinicos", "DC");
                vJoinDatosClinicos.Where(new TField("DC", "Empresa"), OperadoresFiltros.Igual, new TField("I", "Empresa"));
                vJoinDatosClinicos.Where(new TField("DC", "Empleado"), OperadoresFiltros.Igual, new TField("I", "Empleado"));

                // Code-to-text translation happens in SQL. cols.Estado reads the text under the
                // alias EstadoCivil, not the stored code.
                TCase casexEstado = new TCase(new TField("I", "est_civil"), new TValue(""), "EstadoCivil");
                casexEstado.AddWhen(new TValue("0"), new TValue("Soltero"));
                casexEstado.AddWhen(new TValue("1"), new TValue("Casado"));
                casexEstado.AddWhen(new TValue("2"), new TValue("Divorciado"));
                casexEstado.AddWhen(new TValue("3"), new TValue("Viudo"));
                casexEstado.AddWhen(new TValue("4"), new TValue("Separado"));
                casexEstado.AddWhen(new TValue("5"), new TValue("Union Libre"));

                TCase casexNac = new TCase(new TField("I", "nacionalidad"), new TValue(""), "nombre_nacionalidad");
                casexNac.AddWhen(new TValue("N"), new TValue("Nacional"));
                casexNac.AddWhen(new TValue("E"), new TValue("Extranjero"));

                // Only five blood type codes are translated. The result is read as
                // NombreTipoSangre.
                TCase vNombreTipoSangre = new TCase(new TField("I", "TipoSangre"), new TValue(""), "NombreTipoSangre");
                vNombreTipoSangre.AddWhen(new TValue("0"), new TValue("O +"));
                vNombreTipoSangre.AddWhen(new TValue("1"), new TValue("O -"));
                vNombreTipoSangre.AddWhen(new TValue("2"), new TValue("A"));
                vNombreTipoSangre.AddWhen(new TValue("3"), new TValue("B"));
                vNombreTipoSangre.AddWhen(new TValue("4"), new TValue("AB"));




                TQuery vQuery = new TQuery(this._Transaccion.Conexion);

                vQuery.Selected(new TField("I", "Empleado"));
                vQuery.Selected(new TField("I", "Empresa"));
                vQuery.Selected(new TField("I", "Cedula"));
                vQuery.Selected(casexEstado);
                vQuery.Selected(new TField("I", "Telefono1"));
                vQuery.Selected(new TField("I", "Fec_nacimiento"));
                vQuery.Selected(casexNac);
                vQuery.Selected(new TField("I", "Profesion"));
                vQuery.Selected(new TField("I", "Sexo"));
                vQuery.Selected(new TField("I", "cant_hijos"));
                vQuery.Selected(new TField("I", "email"));
                vQuery.Selected(new TField("A", "descripcion", "Area"));
                vQuery.Selected(new TField("D", "descripcion", "Departamento"));
                vQuery.Selected(new TField("S", "descripcion", "Seccion"));
                vQuery.Selected(new TField("O", "descripcion", "Oficina"));
                vQuery.Selected(new TField("I", "fec_ingreso"));
                vQuery.Selected(new TField("T", "descripcion", "TipoPlanilla"));
                vQuery.Selected(new TDateDiff(new TField("I", "fec_ingreso"), new TGetDate(), PartOfDate.DD, "Antiguedad"));
                vQuery.Selected(new TField("P", "Descripcion", "Puesto"));
                vQuery.Selected(new TField("C", "Descripcion", "Categoria"));
                vQuery.Selected(new TField("I", "SalarioBase"));
                vQuery.Selected(new TField("I", "DiasVac"));
                vQuery.Selected(new TField("I", "ReportarA"));
                vQuery.Selected(new TField("I", "Nombre"));
                vQuery.Selected(new TField("I", "Apellido1"));
                vQuery.Selected(new TField("I", "Apellido2"));
                vQuery.Selected(new TField("I", "direccion"));
                vQuery.Selected(new TField("I", "Apartado"));
                vQuery.Selected(new TField("F", "UbicacionFotos"));
                // Muestra_DiasVacaciones comes from PL_ParametrosGenerales (alias G), which is
                // added as a second source with no join condition. Only the first returned row is
                // read below.
                vQuery.Selected(new TField("G", "Muestra_DiasVacaciones"));
                vQuery.Selected(casexEstado);
                vQuery.Selected(new TField("DC", "Clinico_Padecimientos"));
                vQuery.Selected(new TField("DC", "Clinico_Medicamentos"));
                vQuery.Selected(new TField("DC", "Clinico_Alergias"));
                vQuery.Selected(new TField("DC", "Clinico_Cirugias"));
                vQuery.Selected(new TField("DC", "Clinico_Otros"));
                vQuery.Selected(vNombreTipoSangre);


                vQuery.From(new TFrom("PL_ParametrosGenerales", "G", true));
                vQuery.From(new TFrom("Pl_Empleados", "I", true));
                vQuery.From(vJoinCategoria);
                vQuery.From(vJoinArea);
                vQuery.From(vJoinDepto);
                vQuery.From(vJoinOficina);
                vQuery.From(vJoinSeccion);
                vQuery.From(vJoinPuesto);
                vQuery.From(vJoinTPlanilla);
                vQuery.From(vJoinFoto);
                vQuery.From(vJoinDatosClinicos);
 
                // Both keys together select a single employee.
                vQuery.Where(new TField("I", "empresa"), OperadoresFiltros.Igual, new TValue(pEmpresa));
                vQuery.Where(new TField("I", "empleado"), OperadoresFiltros.Igual, new TValue(pEmpleado));

                if (vQuery.Open())
                {
                    if (vQuery.RowCount > 0)
                    {
                        // Empleado and Empresa are set first, because ConsultaDiasVacacionesRH and
                        // DarJefeDirecto read them back from cols later in this block.
                        cols.Empleado = vQuery.Data.Rows[0].Field<int>("Empleado");
                        cols.Empresa = vQuery.Data.Rows[0].Field<int>("Empresa");

                        cols.Nombre = vQuery.Data.Rows[0].Field<String>("Nombre").Trim();
                        cols.Apellido1 = vQuery.Data.Rows[0].Field<String>("Apellido1").Trim();
                        cols.Apellido2 = vQuery.Data.Rows[0].Field<String>("Apellido2").Trim();
                        cols.Cedula = vQuery.Data.Rows[0].Field<String>("Cedula");

                        cols.Direccion = vQuery.Data.Rows[0].Field<String>("Direccion");
                        cols.Area = vQuery.Data.Rows[0].Field<String>("Area");
                        cols.Departamento = vQuery.Data.Rows[0].Field<String>("Departamento");
                        cols.Oficina = vQuery.Data.Rows[0].Field<String>("Oficina");
                        // Some names differ in case from the selected aliases, such as seccion and
                        // diasvac. DataRow column lookup by name ignores case when only one column
                        // matches.
                        cols.Seccion = vQuery.Data.Rows[0].Field<String>("seccion");
                        cols.SalarioBase = vQuery.Data.Rows[0].Field<Decimal>("SalarioBase");
                        cols.Profesion = vQuery.Data.Rows[0].Field<String>("profesion");
                        // Field<int> on a null cant_hijos throws and ends the method through the
                        // catch.
                        cols.CantidadHijos = vQuery.Data.Rows[0].Field<int>("cant_hijos");
                        cols.Puesto = vQuery.Data.Rows[0].Field<String>("Puesto");
                        cols.CategoriaPuesto = vQuery.Data.Rows[0].Field<string>("Categoria");

                        // Dates are stored as text. In a custom .NET format, "/" is replaced by
                        // the current culture's date separator.
                        cols.FecIngreso = vQuery.Data.Rows[0].Field<DateTime>("fec_ingreso").ToString("dd/MM/yyyy");
                        cols.FechaNac = vQuery.Data.Rows[0].Field<DateTime>("fec_nacimiento").ToString("dd/MM/yyyy");



                        cols.DiasVac = vQuery.Data.Rows[0].Field<decimal>("diasvac");
                        // Seniority is worked out in C# against the local clock in DateTime.Now,
                        // from the same fec_ingreso value.
                        cols.Antiguedad = DarAntiguedad(vQuery.Data.Rows[0].Field<DateTime>("fec_ingreso"));
                        cols.Muestra_DiasVacaciones = vQuery.Data.Rows[0].Field<Boolean>("Muestra_DiasVacaciones");

                        // Runs a second query on the same connection. A failure there gives 0 and
                        // doesn't stop this method.
                        cols.diaspendientesrh = ConsultaDiasVacacionesRH(cols.Empleado, cols.Empresa);

                        // Every value other than "M", including null, is shown as Femenino.
                        if (vQuery.Data.Rows[0].Field<String>("Sexo") == "M")
                            cols.Sexo = "Masculino";
                        else
                            cols.Sexo = "Femenino";

                        cols.Estado = vQuery.Data.Rows[0].Field<String>("EstadoCivil");
                        cols.Nacionalidad = vQuery.Data.Rows[0].Field<String>("nombre_nacionalidad");
                        cols.TipoPlanilla = vQuery.Data.Rows[0].Field<String>("TipoPlanilla");
                        cols.Telefono = vQuery.Data.Rows[0].Field<String>("telefono1");
                        cols.Email = vQuery.Data.Rows[0].Field<String>("email");
                        cols.Apartado = vQuery.Data.Rows[0].Field<String>("Apartado");
                        // ReportaA must be filled before DarJefeDirecto runs, because that method
                        // filters on it.
                        cols.ReportaA = vQuery.Data.Rows[0].Field<Int32>("ReportarA");
                        cols.Padecimientos = vQuery.Data.Rows[0].Field<String>("Clinico_Padecimientos");
                        cols.Medicamentos = vQuery.Data.Rows[0].Field<String>("Clinico_Medicamentos");
                        cols.Alergias = vQuery.Data.Rows[0].Field<String>("Clinico_Alergias");
                        cols.Cirugias = vQuery.Data.Rows[0].Field<String>("Clinico_Cirugias");
                        cols.OtrosDatos = vQuery.Data.Rows[0].Field<String>("Clinico_Otros");
                        cols.TipoSangre = vQuery.Data.Rows[0].Field<String>("NombreTipoSangre");

                        // The result is ignored. When no supervisor row is found, the supervisor
                        // fields keep their earlier values and MsgError is set, yet this method
                        // still returns true.
                        DarJefeDirecto();
                      
                        return true;
                    }
                    else
                    {
                        // The query ran but found no employee. This is the only false path here
                        // that sets its own message.
                        MsgError = "No hay datos de empleado";
                        return false;
                    }
                }
                else
                {
                    return false;
                }
            }
            catch (Exception ex)
            {
                MsgError = ex.Message;
                return false;
            }
        }

        /// <summary>
        /// Fills ListaContactos with the employee's emergency contacts, sorted by name. It returns
        /// true only when at least one contact is found.
        /// </summary>
        public bool ConsultarContactosEmergencia(Int32 pEmpresa, Int32 pEmpleado)
        {
            // The list is cleared before the query, so every false result leaves it empty rather
            // than holding a previous employee's contacts.
            ListaContactos.Clear();
            try
            {
                TQuery vQuery = new TQuery(this._Transaccion.Conexion);

                vQuery.Selected(new TField("C", "Contacto_Nombre"));
                vQuery.Selected(new TField("C", "Contacto_Telefono"));
                vQuery.Selected(new TField("C", "Contacto_Email"));
                vQuery.Selected(new TField("C", "Contacto_Parentesco"));
                vQuery.Selected(new TField("C", "Contacto_Direccion"));


                vQuery.From(new TFrom("PL_Empleados_Salud_Contactos", "C", true));

                vQuery.Where(new TField("C", "Empresa"), OperadoresFiltros.Igual, new TValue(pEmpresa));
                vQuery.Where(new TField("C", "Empleado"), OperadoresFiltros.Igual, new TValue(pEmpleado));

                vQuery.OrdenBy(new TField("C", "Contacto_Nombre"), TipoOrden.Ascendente);

                if (vQuery.Open())
                {
                    if (vQuery.RowCount > 0)
                    {
                        for (int index = 0; index < vQuery.Data.Rows.Count; index++)
                        {
                            // Contact fields are copied as strings without trimming. Nulls are
                            // kept as null.
                            ListaContactos.Add(new TRegContactosEmergencia
                            {
                                Nombre = vQuery.Data.Rows[index].Field<String>("Contacto_Nombre"),
                                Telefono = vQuery.Data.Rows[index].Field<String>("Contacto_Telefono"),
                                Email = vQuery.Data.Rows[index].Field<String>("Contacto_Email"),
                                Parentesco = vQuery.Data.Rows[index].Field<String>("Contacto_Parentesco"),
                                Direccion = vQuery.Data.Rows[index].Field<String>("Contacto_Direccion")


                            });
                        }

                        return true;
                    }
                    else
                    {
                        // Having no contacts also returns false, and MsgError is not changed.
                        return false;
                    }
                }
                else
                {
                    return false;
                }
            }
            catch (Exception ex)
            {
                MsgError = ex.Message;
                return false;
            }
        }

        /// <summary>
        /// Fills ListaDocumentos with the employee's documents that have state "A" and a grade
        /// marked for self-service, oldest first. It returns false when none qualify.
        /// </summary>
        public bool ConsultarDocumentos(Int32 pEmpresa, Int32 pEmpleado)
        {
            ListaDocumentos.Clear();
            try
            {
                // INNER joins drop any document without a matching type or grade row for the same
                // company. This differs from the LEFT joins used for the profile.
                TJoin vJoinTipoDoc = new TJoin(TTipoJoin.Inner, "RH_Tipo_Documentos", "TD");
                vJoinTipoDoc.Where(new TField("TD", "Empresa"), OperadoresFiltros.Igual, new TField("DE", "Empresa"));
                vJoinTipoDoc.Where(new TField("TD", "Id"), OperadoresFiltros.Igual, new TField("DE", "TipoDocumento_id"));
                
                TJoin vJoinGrados = new TJoin(TTipoJoin.Inner, "RH_Grados", "G");
                vJoinGrados.Where(new TField("G", "Empresa"), OperadoresFiltros.Igual, new TField("DE", "Empresa"));
                vJoinGrados.Where(new TField("G", "Grado_Id"), OperadoresFiltros.Igual, new TField("DE", "Documento_GradoId"));

                
                
                TQuery vQuery = new TQuery(this._Transaccion.Conexion);

                vQuery.Selected(new TField("TD", "Descripcion"));
                vQuery.Selected(new TField("DE", "Documento_Nombre"));
                vQuery.Selected(new TField("DE", "Documento_Descripcion"));
                vQuery.Selected(new TField("DE", "Documento_Fecha_Obtencion"));
                vQuery.Selected(new TField("G", "Grado_Nombre"));
               

                vQuery.From(new TFrom("RH_DocumentosxEmpleado", "DE", true));
                vQuery.From(vJoinTipoDoc);
                vQuery.From(vJoinGrados);
                

                vQuery.Where(new TField("DE", "Empresa"), OperadoresFiltros.Igual, new TValue(pEmpresa));
                vQuery.Where(new TField("DE", "Empleado"), OperadoresFiltros.Igual, new TValue(pEmpleado));
                vQuery.Where(new TField("DE", "Documento_Estado"), OperadoresFiltros.Igual, new TValue("A"));
                // This filter is on the joined grade table, so a grade's Grado_MostrarAutogestion
                // flag decides whether its documents are shown.
                vQuery.Where(new TField("G", "Grado_MostrarAutogestion"), OperadoresFiltros.Igual, new TValue(1));
                vQuery.OrdenBy(new TField("DE", "Documento_Fecha_Obtencion"), TipoOrden.Ascendente);

                if (vQuery.Open())
                {
                    if (vQuery.RowCount > 0)
                    {
                        for (int index = 0; index < vQuery.Data.Rows.Count; index++)
                        {
                            // Fecha is formatted yyyy/MM/dd, unlike the dd/MM/yyyy profile dates.
                            // A null Documento_Fecha_Obtencion throws, and the list keeps only the
                            // rows added before that.
                            ListaDocumentos.Add(new TRegDocumentoEmpleado
                            {
                                TipoDocumento = vQuery.Data.Rows[index].Field<String>("Descripcion"),
                                Nombre = vQuery.Data.Rows[index].Field<String>("Documento_Nombre"),
                                Descripcion = vQuery.Data.Rows[index].Field<String>("Documento_Descripcion"),
                                Fecha = vQuery.Data.Rows[index].Field<DateTime>("Documento_Fecha_Obtencion").ToString("yyyy/MM/dd"),
                                Grado = vQuery.Data.Rows[index].Field<String>("Grado_Nombre")
                                
                            });
                        }

                        return true;
                    }
                    else
                    {
                        return false;
                    }
                }
                else
                {
                    return false;
                }
            }
            catch (Exception ex)
            {
                MsgError = ex.Message;
                return false;
            }
        }

        /// <summary>
        /// Looks up the supervisor whose employee number is cols.ReportaA, in company cols.Empresa.
        /// It fills Puesto_ReportaA and Nombre_ReportaA. It depends on ConsultarInfoGeneral having
        /// set those two fields first.
        /// </summary>
        public bool DarJefeDirecto()
        {

            try
            {
                TJoin vJoinPuesto = new TJoin(TTipoJoin.Left, "pl_puestos", "P");
                // The LEFT join keeps the supervisor even when no position matches, and
                // Puesto_ReportaA is then null.
                vJoinPuesto.Where(new TField("P", "id"), OperadoresFiltros.Igual, new TField("E", "puesto"));

                TQuery vQuery = new TQuery(this._Transaccion.Conexion);

                vQuery.Selected(new TField("E", "Empleado"));
                vQuery.Selected(new TField("E", "Nombre"));
                vQuery.Selected(new TField("E", "Apellido1"));
                vQuery.Selected(new TField("E", "Apellido2"));
                vQuery.Selected(new TField("P", "Descripcion", "Puesto"));

                vQuery.From(new TFrom("pl_empleados", "E", true));
                vQuery.From(vJoinPuesto);

                vQuery.Where(new TField("E", "empresa"), OperadoresFiltros.Igual, new TValue(cols.Empresa));
                vQuery.Where(new TField("E", "empleado"), OperadoresFiltros.Igual, new TValue(cols.ReportaA));

                if (vQuery.Open())
                {
                    if (vQuery.RowCount > 0)
                    {

                        cols.Puesto_ReportaA = vQuery.Data.Rows[0].Field<String>("Puesto");
                        // The full name is first name plus both surnames, each trimmed and
                        // separated by single spaces. A null part throws, which ends in the catch.
                        cols.Nombre_ReportaA = vQuery.Data.Rows[0].Field<String>("Nombre").Trim() + " " + vQuery.Data.Rows[0].Field<String>("Apellido1").Trim() + " " +
                            vQuery.Data.Rows[0].Field<String>("Apellido2").Trim();

                        return true;
                    }
                    else
                    {
                        // Reached when ReportaA points to no employee in the same company.
                        MsgError = "No hay datos por mostrar";
                        return false;
                    }
                }
                else
                {
                    return false;
                }
            }
            catch (Exception ex)
            {
                MsgError = ex.Message;
                return false;
            }
        }
    }
}
