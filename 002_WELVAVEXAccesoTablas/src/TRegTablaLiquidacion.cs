/*
 * A mutable table row whose Desde and Hasta are integers, not decimals as in the other range rows.
 * It also holds a double Valor and a decimal BasePromedioDias. All start at zero, and the date
 * starts at 1 January 1900.
 */
namespace WELVAVEX.AccesoTablas
{
    public class TRegTablaLiquidacion
    {
        public int Tipo { get; set; }
        public int Desde { get; set; }
        public int Hasta { get; set; }
        /// <summary>
        /// Valor is a double, so combining it with the decimal BasePromedioDias needs an explicit
        /// cast.
        /// </summary>
        public double Valor { get; set; }
        public decimal BasePromedioDias { get; set; }
        public int id { get; set; }
        public string Usuario_Modifica { get; set; }
        public System.DateTime Usuario_Fecha_Actualiza { get; set; }
        public string MsgError { get; set; }


        public TRegTablaLiquidacion()
        {
            Tipo = 0;
            Desde = 0;
            Hasta = 0;
            Valor = 0.0;
            BasePromedioDias = 0.0M;
            id = 0;
            Usuario_Modifica="";
            Usuario_Fecha_Actualiza = new System.DateTime(1900, 1, 1);
            MsgError = "";
        }

    }
}
