/*
 * A mutable record pairing IndMontoPorc with Valor and SalarioBase, plus a currency code, a
 * second-currency amount and TipoCambio. No conversion happens here: SalarioAdelantoExtranjera is
 * not computed from Valor or TipoCambio, so callers must keep them consistent. The constructor
 * sets every property.
 */
namespace WELVAVEX.AccesoTablas
{
    public class TRegSalarioAdelanto
    {
        public int Empresa { get; set; }
        public int Empleado { get; set; }
        public int TipoPlanilla { get; set; }
        public int NumNomina { get; set; }
        public string IndMontoPorc { get; set; }
        public decimal Valor { get; set; }
        public decimal SalarioBase { get; set; }

        public int MonedaSalario { get; set; }
        public decimal SalarioAdelantoExtranjera { get; set; }
        /// <summary>
        /// TipoCambio starts at zero, so dividing a decimal by it before a caller sets it throws
        /// DivideByZeroException.
        /// </summary>
        public decimal TipoCambio { get; set; }
        public string MsgError { get; set; }

        public string Indicador { get; set; }
        public string NomCompleto { get; set; }

        public TRegSalarioAdelanto()
        {
            Empresa = 0;
            Empleado = 0;
            TipoPlanilla = 0;
            NumNomina = 0;
            IndMontoPorc = "";
            Valor = 0.0M;
            SalarioBase = 0.0M;

            MonedaSalario = 0;
            SalarioAdelantoExtranjera = 0.0M;
            TipoCambio = 0.0M;
            MsgError = "";

            Indicador = "";
            NomCompleto = "";
        }
    }
}
