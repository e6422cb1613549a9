/*
 * Describes one generated payroll check for an employee: payroll type and number, check type, bank
 * account, payee, date, amount, concept, accounting account and five cost-center slots.
 * TRegPLChequesGenDetalle lines share its key fields and add Linea. The constructor zeroes
 * numbers, empties strings and sets both dates to 1 January 1900.
 */
using System;

namespace WELVAVEX.AccesoTablas
{
    public class TRegPLChequesGen
    {
        public int Empresa { get; set; }
        public int Empleado { get; set; }
        public int TipoPlanilla { get; set; }
        public int NumNomina { get; set; }
        public int TipoCheque { get; set; }
        public int CtaBancaria { get; set; }
        public string PagarA { get; set; }
        public DateTime Fecha { get; set; }
        public decimal Monto { get; set; }
        public string Concepto { get; set; }
        /// <summary>
        /// FechaCierre is nullable, yet the constructor gives it 1 January 1900, so a new record is
        /// not null here; code that treats null as a missing close date sees a value until
        /// something assigns null.
        /// </summary>
        public DateTime? FechaCierre { get; set; }
        public int CtaContable { get; set; }
        public int Centro_Costo { get; set; }
        public string NomCompleto { get; set; }
        public string MsgError { get; set; }
        public int Centro_Costo2 { get; set; }
        public int Centro_Costo3 { get; set; }
        public int Centro_Costo4 { get; set; }
        public int Centro_Costo5 { get; set; }

        public TRegPLChequesGen()
        {
            Empresa = 0;
            Empleado = 0;
            TipoPlanilla = 0;
            NumNomina = 0;
            TipoCheque = 0;
            CtaBancaria = 0;
            PagarA = "";
            Fecha =  new DateTime(1900, 1, 1);
            Monto = 0.00M;
            Concepto = "";
            FechaCierre = new DateTime(1900, 1, 1);
            CtaContable = 0;
            Centro_Costo = 0;
            NomCompleto = String.Empty;
            MsgError = "";
            Centro_Costo2 = 0;
            Centro_Costo3 = 0;
            Centro_Costo4 = 0;
            Centro_Costo5 = 0;
        }
    }
}
