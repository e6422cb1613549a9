/*
 * Holds one retroactive adjustment row linking the payroll where it is applied
 * (TipoPlanillaAplica, NumNominaAplica) to a source payroll and an IngresoDeduccion code, with the
 * previous and current values.
 */
namespace WELVAVEX.AccesoTablas
{
    public class TRegAumentosRetroactivos
    {
        public int Empresa { get; set; }
        public int TipoPlanillaAplica { get; set; }
        public int NumNominaAplica { get; set; }
        public int Empleado { get; set; }
        public int NumeroAP { get; set; }
        public int TipoPlanilla { get; set; }
        public int NumNomina { get; set; }
        public int IngresoDeduccion { get; set; }
        public string Tipo { get; set; }
        public decimal ValorAnterior { get; set; }
        public decimal ValorActual { get; set; }
        public string MsgError { get; set; }
        /// <summary>
        /// Every member is set, numbers and decimals to zero and text to empty, so a fresh instance
        /// has no nulls.
        /// </summary>
        public TRegAumentosRetroactivos()
        {
            Empresa = 0;
            TipoPlanillaAplica = 0;
            NumNominaAplica = 0;
            Empleado = 0;
            NumeroAP = 0;
            TipoPlanilla = 0;
            NumNomina = 0;
            IngresoDeduccion = 0;
            Tipo = "";
            ValorAnterior = 0.0m;
            ValorActual = 0.0m;
            MsgError = "";
        }
    }
}
