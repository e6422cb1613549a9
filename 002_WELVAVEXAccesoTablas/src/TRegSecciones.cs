/*
 * A mutable record with the integers Empresa, Area and Depto above its own id and a Descripcion.
 * The constructor sets every property and uses 1 January 1900 for the date.
 */
namespace WELVAVEX.AccesoTablas
{
    public class TRegSecciones
    {        
        public int Empresa { get; set; }
        public int Area { get; set; }
        public int Depto { get; set; }
        public int id { get; set; }
        public string Descripcion { get; set; }
        public string Usuario_Modifica { get; set; }
        public System.DateTime Usuario_Fecha_Actualiza { get; set; }
        public string MsgError { get; set; }

        public TRegSecciones()
        {
            Empresa = 0;
            Area = 0;
            Depto = 0;
            id  = 0;
            Descripcion = "";
            Usuario_Modifica = "";
            Usuario_Fecha_Actualiza = new System.DateTime(1900, 1, 1);
            MsgError  = "";
        }
    }
}
