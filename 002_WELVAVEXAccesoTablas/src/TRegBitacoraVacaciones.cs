/*
 * Holds one vacation log entry per company and employee, with the current days as a double but the
 * accumulated days as a decimal, plus the entry, update and last-entry dates.
 */
using System;

namespace WELVAVEX.AccesoTablas
{
    public class TRegBitacoraVacaciones
    {
        public int Empresa { get; set; }
        public int Empleado { get; set; }
        public double DiasActual { get; set; }
        public DateTime Fecha { get; set; }
        public DateTime Fecha_Actualizacion { get; set; }
        public decimal DiasAcumulaVacaciones { get; set; }
        public string MsgError { get; set; }
        public DateTime Fecha_Ultima_Bitacora { get; set; }
        /// <summary>
        /// MsgError is not assigned and stays null; all three dates start at 1900-01-01.
        /// </summary>
        public TRegBitacoraVacaciones()
        {
            Empresa = 0;
            Empleado = 0;
            DiasActual = 0;
            Fecha = new DateTime(1900, 1, 1);
            Fecha_Actualizacion = new DateTime(1900, 1, 1);
            DiasAcumulaVacaciones = 0;
            Fecha_Ultima_Bitacora = new DateTime(1900, 1, 1);
        }
    }
}
