/*
 * Describes one payroll period record: company, id, payroll type and number, the date range,
 * period length in days and hours, start and end year-month pairs, a module name, an execution
 * time and a user ID.
 */
using System;

namespace WELVAVEX.AccesoTablas
{
    public class TRegPlanilla
    {
        public int Empresa { get; set; }
        public int id { get; set; }
        public int TipoPlanilla { get; set; }
        public int NumNomina { get; set; }
        public DateTime FechaDesde { get; set; }
        public DateTime  FechaHasta { get; set; }
        public Boolean UltimaMes { get; set; }
        public int Periodicidad { get; set; }
        /// <summary>
        /// DiasPeriodo and HrsPeriodo are double, unlike the decimal amounts elsewhere, so
        /// fractional values carry binary rounding.
        /// </summary>
        public double DiasPeriodo { get; set; }
        public double HrsPeriodo { get; set; }
        public Boolean SegundaPlanilla { get; set; }
        public string Modulo { get; set; }
        public int AnoIni { get; set; }
        public int MesIni { get; set; }
        public int AnoFin { get; set; }
        public int MesFin { get; set; }
        public DateTime Fecha_Ejecucion { get; set; }
        public String Usuario_ID { get; set; }

        /// <summary>
        /// Modulo and Usuario_ID are not assigned, so they start null, and DiasPeriodo and
        /// HrsPeriodo keep double's default 0.0; the three dates start at 1 January 1900 and both
        /// flags at false.
        /// </summary>
        public TRegPlanilla()
        {
            Empresa = 0;
            id = 0;
            TipoPlanilla = 0;
            NumNomina = 0;
	        FechaDesde = new DateTime(1900,1,1);
	        FechaHasta = new DateTime(1900,1,1);
	        UltimaMes = false;
	        Periodicidad = 0;
	        SegundaPlanilla = false;
        	AnoIni = 0;
	        MesIni = 0;
	        AnoFin = 0;
	        MesFin = 0;
	        Fecha_Ejecucion = new DateTime(1900,1,1);
        }
    }
}
