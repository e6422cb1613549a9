/*
 * Holds one month's salary-book row for an employee: days worked, income, deductions, tax credits,
 * tax, net pay, organizational codes, salary with its currency code, and audit fields. Anno and
 * Mes are stored apart, and the read-only Fecha joins them into a year-month key. The constructor
 * zeroes every number, empties every string and sets Usuario_Fecha_Actualiza to 1 January 1900.
 */
using System;

namespace WELVAVEX.AccesoTablas
{
    public class TRegLibroSalario
    {
        public int Empresa { get; set; }
        public int Empleado { get; set; }
        /// <summary>
        /// Fecha appends Mes, padded to at least two digits, to Anno: Mes 3 becomes "03", and a new
        /// record with both at zero yields "000". Four-digit years with months 1 to 12 give
        /// six-character strings that sort in calendar order.
        /// </summary>
        public string Fecha { get { return Anno.ToString() + String.Format("{0:00}", Mes); } }
        public int Anno { get; set; }
        public int Mes { get; set; }
        public decimal DiasLaborados { get; set; }
        public decimal Ingresos { get; set; }
        public decimal Deducciones { get; set; }
        public decimal CreditosFiscales { get; set; }
        public decimal DeduccionesExcluyentes { get; set; }
        public decimal Renta { get; set; }
        public decimal SalarioNeto { get; set; }
        public string MsgError { get; set; }
        public int Area { get; set; }
        public int Depto { get; set; }
        public int Seccion { get; set; }
        public int Oficina { get; set; }
        public decimal DiasIns { get; set; }
        public decimal Subsidios { get; set; }
        public decimal Extraordinario { get; set; }
        public decimal MontoSeguroObligatorio { get; set; }
        public string Usuario_Modifica { get; set; }
        public DateTime Usuario_Fecha_Actualiza { get; set; }
        public string Periodo { get; set; }
        public decimal Salario { get; set; }
        public int Moneda_Salario { get; set; }
        public string NomCompleto { get; set; }
        public string EstadoEmp { get; set; }

        public TRegLibroSalario()
        {
            Empresa = 0;
            Empleado = 0;
            Anno = 0;
            Mes = 0;
            DiasLaborados = 0.0M;
            Ingresos = 0.0M;
            Deducciones = 0.0M;
            DeduccionesExcluyentes = 0.0M;
            Renta = 0.0M;
            SalarioNeto = 0.0M;
            CreditosFiscales = 0.0M;
            MsgError = "";
            NomCompleto = "";
            Area = 0;
            Depto = 0;
            Seccion = 0;
            Oficina = 0;
            DiasIns = 0.0M;
            Subsidios = 0.0M;
            Extraordinario = 0.0M;
            MontoSeguroObligatorio = 0.0M;
            Usuario_Modifica = "";
            // The update time defaults to 1 January 1900, as in TRegOficinas and TRegPolizas,
            // rather than DateTime's own default of year 1.
            Usuario_Fecha_Actualiza = new DateTime(1900, 1, 1);
            Periodo = "";
            Salario = 0.0M;
            EstadoEmp = "";
            Moneda_Salario = 0;
        }
    }
}
