/*
 * Holds one embargo or pension deduction for an employee. It carries initial, per-payment and
 * remaining amounts, beneficiary, authority and bank account, status and annulment details,
 * aguinaldo and school-salary amounts, plus payroll type, a shortfall amount and an Ultima flag.
 * Every string starts empty, every amount at 0, both dates at the same fixed early value and
 * Ultima false.
 */
using System;

namespace WELVAVEX.AccesoTablas
{
    public class TRegEmbargosPensiones
    {
        public int Empresa { get; set; }
        public int Empleado { get; set; }
        public int Embargo { get; set; }
        public string Tipo { get; set; }
        /// <summary>
        /// Monto_inicial, Monto_pagar and Monto_restante are stored independently. Nothing here
        /// recomputes Monto_restante when a payment is recorded, so callers must update it.
        /// </summary>
        public decimal Monto_inicial { get; set; }
        public decimal Monto_pagar { get; set; }
        public decimal Monto_restante { get; set; }
        public string Beneficiario { get; set; }
        public string Alcaldia { get; set; }
        public string CuentaBancaria { get; set; }
        public string Estado { get; set; }
        public string ComentarioAnula { get; set; }
        public string UsuarioAnula { get; set; }
        /// <summary>
        /// FechaAnula keeps its constructor value until set, so comparing against that value shows
        /// that no annulment date has been stored.
        /// </summary>
        public DateTime FechaAnula { get; set; }
        public decimal Monto_Aguinaldo { get; set; }
        public decimal SalarioEscolar { get; set; }
        public string Usuario_Modifica { get; set; }
        public DateTime Usuario_Fecha_Actualiza { get; set; }
        public string MsgError { get; set; }
        public string NomCompleto { get; set; }
        public int TipoPlanilla { get; set; }
        public decimal MontoFaltante { get; set; }
        public bool Ultima { get; set; }

        public TRegEmbargosPensiones()
        {
            Empresa = 0;
            Empleado = 0;
            Embargo = 0;
            Tipo = "";
            Monto_inicial = 0.0M;
            Monto_pagar = 0.0M;
            Monto_restante = 0.0M;
            Beneficiario = "";
            Alcaldia = "";
            CuentaBancaria = "";
            Estado = "";
            ComentarioAnula = "";
            UsuarioAnula = "";
            FechaAnula = new DateTime(1900, 1, 1);
            Monto_Aguinaldo = 0.0M;
            SalarioEscolar = 0.0M;
            Usuario_Modifica = "";
            Usuario_Fecha_Actualiza = new DateTime(1900, 1, 1);
            MsgError = "";
            NomCompleto = "";
            TipoPlanilla = 0;
            MontoFaltante = 0.0M;
            Ultima = false;
        }
    }
}
