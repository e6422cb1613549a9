/*
 * Holds one detail line of a generated check, keyed by the same fields as TRegPLChequesGen plus
 * Linea, with an accounting account, a description, an amount, a credit flag and five cost-center
 * slots. The constructor sets numbers to zero, strings to empty and Credito to false.
 */
using System;

namespace WELVAVEX.AccesoTablas
{
    public class TRegPLChequesGenDetalle
    {
        public int Empresa { get; set; }
        public int Empleado { get; set; }
        public int TipoPlanilla { get; set; }
        public int NumNomina { get; set; }
        public int TipoCheque { get; set; }
        /// <summary>
        /// Linea tells apart lines that share every other key field; it starts at zero.
        /// </summary>
        public int Linea { get; set; }
        public int CtaContable { get; set; }
        public string Descripcion { get; set; }
        /// <summary>
        /// Credito starts false, so a line is not a credit unless set; the amount itself lives in
        /// Monto.
        /// </summary>
        public Boolean Credito { get; set; }
        public decimal Monto { get; set; }
        public int Centro_Costo { get; set; }
        public int Centro_Costo2 { get; set; }
        public int Centro_Costo3 { get; set; }
        public int Centro_Costo4 { get; set; }
        public int Centro_Costo5 { get; set; }
        public string MsgError { get; set; }

        public TRegPLChequesGenDetalle()
        {
            Empresa = 0;
            Empleado = 0;
	        TipoPlanilla = 0;
	        NumNomina = 0;
	        TipoCheque = 0;
	        Linea = 0;
	        CtaContable = 0;
	        Descripcion = "";
	        Credito = false;
	        Monto = 0.0M;
	        Centro_Costo = 0;
            Centro_Costo2 = 0;
            Centro_Costo3 = 0;
            Centro_Costo4 = 0;
            Centro_Costo5 = 0;
            MsgError = "";
        }
    }
}
