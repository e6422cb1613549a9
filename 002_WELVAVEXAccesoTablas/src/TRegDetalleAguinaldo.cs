/*
 * Holds one month of an employee's aguinaldo figures: the month's amount, a running total as
 * decimal, a foreign-currency running total as double, and the resulting aguinaldo, plus a Periodo
 * label.
 */
using WELVAVEX.AccesoDatos;

namespace WELVAVEX.AccesoTablas
{
    public class TRegDetalleAguinaldo
    {
        public int Empleado { get; set; }
        public int Mes { get; set; }
        public int Ano { get; set; }
        /// <summary>
        /// Fecha has no setter and is rebuilt on each read from Rutinas.GetMesNombre(Mes), a space
        /// and Ano. It therefore follows any later change to Mes or Ano, but cannot be assigned
        /// directly.
        /// </summary>
        public string Fecha { get { return Rutinas.GetMesNombre(Mes) + " " + Ano.ToString(); } }
        public decimal Monto { get; set; }
        public decimal Acumulado { get; set; }
        public double AcumuladoMonedaExtranjera { get; set; }
        public decimal Aguinaldo { get; set; }
        public string MsgError { get; set; }
        public string Periodo { get; set; }

        public TRegDetalleAguinaldo()
        {
            Empleado = 0;
            Mes = 0;
            Ano = 0;
            Monto = 0.0M;
            Acumulado = 0.0M;
            AcumuladoMonedaExtranjera = 0.0D;
            Aguinaldo = 0.0M;
            MsgError = "";
            Periodo = "";
        }
    }
}
