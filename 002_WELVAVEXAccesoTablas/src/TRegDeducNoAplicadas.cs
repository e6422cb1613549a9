/*
 * Holds one income/deduction entry for an employee within a payroll type and payroll number. It
 * carries the amount, balance, priority and payment (Abono) figures, plus display names for the
 * employee and the item. Every number starts at 0 and every string starts empty.
 */
namespace WELVAVEX.AccesoTablas
{
    public class TRegDeducNoAplicadas
    {
        public int Empresa { get; set; }
        public int Empleado { get; set; }
        public int IngresoDeduccion { get; set; }
        public string Tipo { get; set; }
        public int TipoPlanilla { get; set; }
        public int NumNomina { get; set; }
        public decimal Monto { get; set; }
        public decimal Saldo { get; set; }
        /// <summary>
        /// prioridad is the only lower-case property here, so any binding by name must match that
        /// casing.
        /// </summary>
        public int prioridad { get; set; }
        public string MsgError { get; set; }
        public string NomCompleto { get; set; }
        public decimal Abono { get; set; }
        public string NomIngDed { get; set; }

        public TRegDeducNoAplicadas()
        {
            Empresa = 0;
            Empleado = 0;
            IngresoDeduccion = 0;
            Tipo = "";
            TipoPlanilla = 0;
            NumNomina = 0;
            Monto = 0.0M;
            Saldo = 0.0M;
            prioridad = 0;
            MsgError = "";
            NomCompleto = "";
            Abono = 0.0M;
            NomIngDed = "";
        }
    }
}
