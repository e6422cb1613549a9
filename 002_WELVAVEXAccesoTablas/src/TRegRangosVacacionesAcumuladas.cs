/*
 * A mutable band row that pairs a decimal range, Desde to Hasta, with a Dias value. All three
 * start at zero and MsgError starts empty.
 */
namespace WELVAVEX.AccesoTablas
{
    public class TRegRangosVacacionesAcumuladas
    {
        
        public decimal Desde { get; set; }
        public decimal Hasta { get; set; }
        public decimal Dias { get; set; }
        public string MsgError { get; set; }


        public TRegRangosVacacionesAcumuladas()
        {
            Desde = 0.0M;
            Hasta = 0.0M;
            Dias = 0.0M;
            MsgError = "";
        }

    }
}
