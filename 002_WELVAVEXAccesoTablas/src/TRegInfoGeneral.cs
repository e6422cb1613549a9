/*
 * Holds one employee's general profile as a plain record with no logic besides its constructor. It
 * covers identity and contact data, placement by area, department, section and office, job and
 * payroll data, the person the employee reports to, vacation balances and medical notes. The
 * constructor sets most strings to empty and every number to zero, so a new record can be read or
 * bound without null checks on those fields. MsgError gives the record a place to carry an error
 * text next to its data.
 */
namespace WELVAVEX.AccesoTablas
{
    public class TRegInfoGeneral
    {
        public int Empresa { get; set; }
        public int Empleado { get; set; }
        public string Cedula { get; set; }
        public string Nombre { get; set; }
        public string Apellido1 { get; set; }
        public string Apellido2 { get; set; }
        public string Estado { get; set; }
        public string Telefono { get; set; }
        /// <summary>
        /// FechaNac, FecIngreso and Antiguedad are kept as text; nothing here parses or checks
        /// their format, and each starts as an empty string.
        /// </summary>
        public string FechaNac { get; set; }
        public string Direccion { get; set; }
        public string Nacionalidad { get; set; }
        public string Profesion { get; set; }
        public string Sexo { get; set; }
        public int CantidadHijos { get; set; }
        public string Email { get; set; }
        public string Area { get; set; }
        public string Departamento { get; set; }
        public string Seccion { get; set; }
        public string Oficina { get; set; }
        public string FecIngreso { get; set; }
        public string Apartado { get; set; }
        public string Antiguedad { get; set; }
        public string Puesto { get; set; }
        public string CategoriaPuesto { get; set; }
        public string TipoPlanilla { get; set; }
        public decimal SalarioBase { get; set; }
        public int ReportaA { get; set; }
        public string Puesto_ReportaA { get; set; }
        public string Nombre_ReportaA { get; set; }
        public string MsgError { get; set; }
        public decimal DiasVac { get; set; }
        public bool Muestra_DiasVacaciones { get; set; }
        public decimal diaspendientesrh { get; set; }
        public string Padecimientos { get; set; }
        public string Medicamentos { get; set; }
        public string Alergias { get; set; }
        public string Cirugias { get; set; }
        public string OtrosDatos { get; set; }
        public string TipoSangre { get; set; }

        /// <summary>
        /// Nombre, Apellido1, Apellido2 and MsgError are not assigned here, so they start as null
        /// unlike the other strings; code reading a new record's name parts or MsgError must allow
        /// for null.
        /// </summary>
        public TRegInfoGeneral()
        {
            Empresa = 0;
            Empleado = 0;
            Cedula = "";
            Estado = "";
            Telefono = "";
            FechaNac = "";
            Direccion = "";
            Nacionalidad = "";
            Profesion = "";
            Sexo = "";
            CantidadHijos = 0;
            Email = "";
            Area = "";
            Departamento = "";
            Seccion = "";
            Oficina = "";
            FecIngreso = "";
            Apartado = "";
            Antiguedad = "";
            Puesto = "";
            CategoriaPuesto = "";
            TipoPlanilla = "";
            SalarioBase = 0.0M;
            ReportaA = 0;
            Puesto_ReportaA = "";
            DiasVac = 0.0M;
            Nombre_ReportaA = "";
            // Muestra_DiasVacaciones is the only bool here and starts true, so a new record shows
            // vacation days until something clears it; TRegParametrosGenerales starts its own
            // property of the same name at false.
            Muestra_DiasVacaciones = true;
            diaspendientesrh = 0.0M;
            Padecimientos = "";
            Medicamentos = "";
            Alergias = "";
            Cirugias = "";
            OtrosDatos = "";
            TipoSangre = "";
        }
    }
}
