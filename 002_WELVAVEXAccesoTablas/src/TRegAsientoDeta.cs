/*
 * Represents one detail line of an accounting entry tied to a company, payroll type and payroll
 * number. It carries both a single Monto with a Credito flag and separate Creditos and Debitos
 * totals, and it holds data only: nothing here computes them or checks that the two forms agree.
 */
using System;

namespace WELVAVEX.AccesoTablas
{
    public class TRegAsientoDeta
    {
        public int Empresa { get; set; }
        public int TipoPlanilla { get; set; }
        public int NumNomina { get; set; }
        public int Linea { get; set; }
        public int CtaContable { get; set; }
        public string Descripcion { get; set; }
        public string Documento { get; set; }
        public Boolean Credito { get; set; }
        public decimal Monto { get; set; }
        public int Centro_Costo { get; set; }
        public int Mes { get; set; }
        public int Ano { get; set; }
        public string MsgError { get; set; }
        public string CuentaSAP { get; set; }
        public decimal Creditos { get; set; }
        public decimal Debitos { get; set; }
        public string CentroCosto { get; set; }
        public string CentroCostoNomb { get; set; }
        public string Cuenta { get; set; }
        public string CuentaNomb { get; set; }
        public int Centro_Costo2 { get; set; }
        public int Centro_Costo3 { get; set; }
        public int Centro_Costo4 { get; set; }
        public int Centro_Costo5 { get; set; }
        /// <summary>
        /// CentroCosto, CentroCostoNomb, Cuenta and CuentaNomb are not assigned, so they start
        /// null, while every other text field starts empty and every number, including the four
        /// extra Centro_Costo slots, starts at zero.
        /// </summary>
        public TRegAsientoDeta()
        {
            Empresa = 0;
            TipoPlanilla = 0;
            NumNomina = 0;
            Linea = 0;
            CtaContable = 0;
            Descripcion = "";
            Documento = "";
            Credito = false;
            Monto = 0.00m;
            Centro_Costo = 0;
            Mes = 0;
            Ano = 0;
            MsgError = "";
            CuentaSAP = "";
            Creditos = 0.00m;
            Debitos = 0.00m;
            Centro_Costo2 = 0;
            Centro_Costo3 = 0;
            Centro_Costo4 = 0;
            Centro_Costo5 = 0;
        }
    }
}
