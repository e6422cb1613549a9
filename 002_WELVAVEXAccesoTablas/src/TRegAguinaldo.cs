/*
 * Carries one record per company, employee and payroll type, holding year, months, accumulated
 * amount, amount and embargo, with no logic beyond defaults.
 */
using System;

namespace WELVAVEX.AccesoTablas
{
    public class TRegAguinaldo
    {
        public int Empresa { get; set; }
        public int Empleado { get; set; }
        public int TipoPlanilla { get; set; }
        public int Ano { get; set; }
        public int Meses { get; set; }
        public decimal Acumulado { get; set; }
        public decimal Monto { get; set; }
        public decimal Embargo { get; set; }
        public string Usuario_Modifica { get; set; }
        public DateTime Usuario_Fecha_Actualiza { get; set; }
        public string MsgError { get; set; }
        /// <summary>
        /// Every member is given a value: numbers and decimals start at zero, text starts empty,
        /// and the update date starts at 1900-01-01 as a placeholder rather than DateTime.MinValue.
        /// </summary>
        public TRegAguinaldo()
        {
            Empresa=0;
            Empleado=0;
            TipoPlanilla=0;
            Ano=0;
            Meses=0;
            Acumulado=0.0m;
            Monto=0.0m;
            Embargo=0.0m;
            Usuario_Modifica="";
            Usuario_Fecha_Actualiza=new DateTime(1900,1,1);
            MsgError="";
        }
    }
}
