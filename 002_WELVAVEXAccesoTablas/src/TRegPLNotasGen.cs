/*
 * Holds one payroll note row as plain settable properties, which callers fill and read directly.
 * The constructor gives every field a non-null default before any value is loaded.
 */
using System;

namespace WELVAVEX.AccesoTablas
{
    /// <summary>
    /// One generated payroll note for an employee (Pl_NotasGen), with the account and cost centres
    /// the note generation charges it to.
    /// </summary>
    public class TRegPLNotasGen
    {
        public int Empresa { get; set; }
        public int Empleado { get; set; }
        public int TipoPlanilla { get; set; }
        public int NumNomina { get; set; }
        public int TipoNota { get; set; }
        public int CtaBancaria { get; set; }
        public DateTime Fecha { get; set; }
        public decimal Monto { get; set; }
        public string Concepto { get; set; }
        /// <summary>
        /// This is nullable, unlike Fecha, so a note with no closing date keeps null instead of a
        /// placeholder date.
        /// </summary>
        public DateTime? FechaCierre { get; set; }
        public int CtaContable { get; set; }
        public int Centro_Costo { get; set; }
        public int Centro_Costo2 { get; set; }
        public int Centro_Costo3 { get; set; }
        public int Centro_Costo4 { get; set; }
        public int Centro_Costo5 { get; set; }
        public string NomCompleto { get; set; }
        public string MsgError { get; set; }

        /// <summary>
        /// Strings start as empty rather than null, and Fecha starts at 1 January 1900, so a new
        /// record can be read without null checks.
        /// </summary>
        public TRegPLNotasGen()
        {
            Empresa = 0;
            Empleado = 0;
            TipoPlanilla = 0;
            NumNomina = 0;
            TipoNota = 0;
            CtaBancaria = 0;
            Fecha = new DateTime(1900, 1, 1);
            Monto = 0.00M;
            Concepto = "";
            FechaCierre = null;
            CtaContable = 0;
            Centro_Costo = 0;
            Centro_Costo2 = 0;
            Centro_Costo3 = 0;
            Centro_Costo4 = 0;
            Centro_Costo5 = 0;
            NomCompleto = "";
            MsgError = "";
        }
    }
}
