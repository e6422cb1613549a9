/*
 * A mutable record with a salary range, two integer codes and an accumulated-days value. The
 * constructor sets every property.
 */
namespace WELVAVEX.AccesoTablas
{
    public class TRegPuestos
    {
        public int id { get; set; }
        public string Descripcion { get; set; }
        /// <summary>
        /// SalMinimo and SalMaximo both start at zero, and no check keeps SalMinimo at or below
        /// SalMaximo.
        /// </summary>
        public decimal SalMinimo { get; set; }
        public decimal SalMaximo { get; set; }
        public int CodINS { get; set; }
        public int CodCCSS { get; set; }
        public string Usuario_Modifica { get; set; }
        public System.DateTime Usuario_Fecha_Actualiza { get; set; }
        /// <summary>
        /// This is a double rather than a decimal like the salary fields, so arithmetic mixing them
        /// needs a conversion.
        /// </summary>
        public double Dias_Vacaciones_Acumulados { get; set; }
        public string MsgError { get; set; }
          
        public TRegPuestos()
        {
            id=0;
            Descripcion="";
            SalMinimo = 0.0M;
            SalMaximo = 0.0M;
            CodINS = 0;
            CodCCSS = 0;
            Usuario_Modifica = "";
            Usuario_Fecha_Actualiza = new System.DateTime(1900,1, 1);
            Dias_Vacaciones_Acumulados = 0.0;
            MsgError="";
        }

    }
}
