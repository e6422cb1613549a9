/*
 * Holds one employee's amount for a Provision within a payroll type and number, tagged with Mes
 * and Ano; every number starts at zero and MsgError at empty.
 */
namespace WELVAVEX.AccesoTablas
{
    public class TRegProvEmpleado
    {
        public int Empresa { get; set; }
        public int Empleado { get; set; }
        public int Provision { get; set; }
        public int TipoPlanilla { get; set; }
        public int NumNomina { get; set; }
        public decimal Monto { get; set; }
        /// <summary>
        /// Mes and Ano are separate ints with no range check, so their default of zero is accepted
        /// as is.
        /// </summary>
        public int Mes { get; set; }
        public int Ano { get; set; }
        public string MsgError { get; set; }

        public TRegProvEmpleado()
        {
            Empresa = 0;
            Empleado = 0;
            Provision = 0;
            TipoPlanilla = 0;
            NumNomina = 0;
            Monto = 0.0M;
            Mes = 0;
            Ano = 0;
            MsgError = "";
        }
    }

}
