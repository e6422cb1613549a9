/*
 * Records a salary change for an employee, holding the salary before and after under a number and
 * a type code, plus who updated it and when.
 */
using System;

namespace WELVAVEX.AccesoTablas
{
    public class TRegAumento
    {
        public int Empresa { get; set; }
        public int Empleado { get; set; }
        public int Numero { get; set; }
        public string Tipo { get; set; }
        public decimal SalarioAnterior { get; set; }
        public decimal SalarioActual { get; set; }
        public string Usuario_Modifica { get; set; }
        public DateTime Usuario_Fecha_Actualiza { get; set; }
        public string MsgError { get; set; }
        /// <summary>
        /// All members get non-null starting values, with both salaries at zero and the update date
        /// at 1900-01-01.
        /// </summary>
        public TRegAumento()
        {
            Empresa = 0;
            Empleado = 0;
            Numero = 0;
            Tipo = "";
            SalarioAnterior = 0m;
            SalarioActual = 0m;
            Usuario_Modifica = "";
            Usuario_Fecha_Actualiza = new DateTime(1900, 1, 1);
            MsgError = "";
        }
    }
}
