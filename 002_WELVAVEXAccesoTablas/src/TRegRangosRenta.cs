/*
 * A mutable band row. Desde and Hasta bound the band, and Porcentaje, Base and Exceso are stored
 * beside them with no formula here tying them together. All start at zero.
 */
namespace WELVAVEX.AccesoTablas
{
    public class TRegRangosRenta
    {
        public decimal Desde { get; set; }
        public decimal Hasta { get; set; }
        public decimal Porcentaje { get; set; }     
        public decimal Base { get; set; }
        public decimal Exceso { get; set; }
        public string Usuario_Modifica { get; set; }
        public System.DateTime Usuario_Fecha_Actualiza { get; set; }
        /// <summary>
        /// Consecutivo orders rows only if the reader sorts by it; the class itself keeps no order.
        /// </summary>
        public int Consecutivo { get; set; }
        public string MsgError { get; set; }

        public TRegRangosRenta()
        {
            Desde = 0.0M;
            Hasta = 0.0M;
            Porcentaje = 0.0M;
            Base = 0.0M;
            Exceso = 0.0M;
            Usuario_Modifica="";
            Usuario_Fecha_Actualiza = new System.DateTime(1900,1, 1);
            Consecutivo = 0;
            MsgError="";
        }

    }
}
