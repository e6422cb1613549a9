/*
 * A mutable record of an id, a Descripcion and the text code Cod_SICERE. Because Cod_SICERE is a
 * string, leading zeros and letters are kept. All properties start at zero, empty text or 1
 * January 1900.
 */
namespace WELVAVEX.AccesoTablas
{
    public class TRegTipoSeguro
    {
        
        public int id { get; set; }
        public string Descripcion { get; set; }
        public string Cod_SICERE { get; set; }
        public string Usuario_Modifica { get; set; }
        public System.DateTime Usuario_Fecha_Actualiza { get; set; }
        public string MsgError { get; set; }
          
        public TRegTipoSeguro()
        {
            id=0;
            Descripcion="";
            Cod_SICERE = "";
            Usuario_Modifica = "";
            Usuario_Fecha_Actualiza = new System.DateTime(1900,1, 1);
            MsgError="";
        }
    }
}
