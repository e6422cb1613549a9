/*
 * A mutable range row: Desde and Hasta bound a decimal band, Porcentaje goes with it, and Tipo and
 * Consecutivo group and number it. All start at zero or empty, and nothing enforces Desde at or
 * below Hasta.
 */
namespace WELVAVEX.AccesoTablas
{
    public class TRegRangoReparto
    {
        
        public int Empresa { get; set; }
        public string Tipo { get; set; }
        public decimal Desde { get; set; }
        public decimal Hasta { get; set; }
        public decimal Porcentaje { get; set; }        
        public int Consecutivo { get; set; }
        public string MsgError { get; set; }


        public TRegRangoReparto()
        {
            Empresa = 0;
            Tipo = "";
            Desde = 0.0M;
            Hasta = 0.0M;
            Porcentaje = 0.0M;
            Consecutivo = 0;
            MsgError = "";
        }

    }
}
