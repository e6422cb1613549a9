/*
 * A mutable range row with decimal bounds Desde and Hasta, a Porcentaje and a number Consecutivo.
 * The constructor zeroes them, empties the strings and sets the date to 1 January 1900. It does
 * not check the bounds.
 */
namespace WELVAVEX.AccesoTablas
{
    public class TRegRangosEmbargo
    {
        public decimal Desde { get; set; }
        public decimal Hasta { get; set; }
        public decimal Porcentaje { get; set; }
        public string Usuario_Modifica { get; set; }
        public System.DateTime Usuario_Fecha_Actualiza { get; set; }
        public int Consecutivo { get; set; }
        public string MsgError { get; set; }

        public TRegRangosEmbargo()
        {
            Desde = 0.0M;
            Hasta = 0.0M;
            Porcentaje = 0.0M;
            Usuario_Modifica="";
            Usuario_Fecha_Actualiza = new System.DateTime(1900,1, 1);
            Consecutivo = 0;
            MsgError="";
        }
    }
}
