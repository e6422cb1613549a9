/*
 * Holds a category with minimum, recommended and maximum salaries as independent decimals; no
 * ordering among them is enforced here. Defaults are zero salaries, empty text and 1900-01-01 for
 * the update date.
 */
using System;

namespace WELVAVEX.AccesoTablas
{
    public class TRegCategoria
    {
        public int id { get; set; }
        public string Descripcion { get; set; }
        public decimal SalMinimo {get; set;}
        public decimal SalRecomendado { get; set; }
        public decimal SalMaximo { get; set; }    
        public string Usuario_Modifica { get; set; }
        public DateTime Usuario_Fecha_Actualiza { get; set; }
        public string MsgError { get; set; }

        public TRegCategoria()
        {
            id = 0;
            Descripcion = "";
            SalMinimo = 0.0m;
            SalRecomendado = 0.0m;
            SalMaximo = 0.0m;
            Usuario_Modifica = "";
            Usuario_Fecha_Actualiza = new DateTime(1900, 1, 1);
            MsgError = "";
        }
    }
}
