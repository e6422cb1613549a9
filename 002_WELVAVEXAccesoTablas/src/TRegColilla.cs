/*
 * Holds the data for one pay slip: employee identity, job and location, salary figures, vacation
 * days and advance, plus header text, the payroll number and a date range.
 */
namespace WELVAVEX.AccesoTablas
{
    public class TRegColilla
    {
        public int Empleado { get; set; }
        public string Nombre { get; set; }
        public string Apellido1 { get; set; }
        public string Apellido2 { get; set; }
        public string Jornada { get; set; }
        public string Ubicacion { get; set; }
        public string Cedula { get; set; }
        public string Puesto { get; set; }
        public decimal SalarioBruto { get; set; }
        public decimal SalarioporHora { get; set; }   
        public decimal SalarioAcumulado {get; set;}
        public decimal Aguinaldo { get; set; }
        public string Profesion { get; set; }
        public decimal DiasVac { get; set; }
        public decimal AdelantoSalario { get; set; }
        public string EmpleadoEncabezado { get; set; }
        public int NumNomina { get; set; }
        /// <summary>
        /// RangoFecha is plain text, so any date formatting happens before it is set.
        /// </summary>
        public string RangoFecha { get; set; }
        public string EmpresaEncabezado { get; set; }
        public string NombrePlanilla { get; set; }
        public string MsgError { get; set; }
        /// <summary>
        /// Ubicacion, Profesion and MsgError are not assigned and stay null, and SalarioAcumulado
        /// keeps its default zero; every other member starts at zero or empty.
        /// </summary>
        public TRegColilla()
        {
            Empleado = 0;
            Nombre = "";
            Apellido1 = "";
            Apellido2 = "";
            Jornada = "";
            Cedula = "";
            Puesto = "";
            SalarioBruto = 0.0m;
            SalarioporHora = 0.0m;
            Aguinaldo = 0.0m;
            DiasVac = 0.0m;
            AdelantoSalario = 0.0m;
            EmpleadoEncabezado = "";
            EmpresaEncabezado = "";
            NumNomina = 0;
            RangoFecha = "";
            NombrePlanilla = "";
        }
    }
}
