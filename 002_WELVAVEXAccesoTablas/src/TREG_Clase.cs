/*
 * Holds one asset class keyed by company and class id; the constructor starts both ids at 0 and
 * the description as an empty string.
 */
namespace WELVAVEX.AccesoTablas
{
    public class TREG_Clase
    {
        public int id_empresa { get; set; }
        public int id_clase { get; set; }
        public string des_clase { get; set; }
        
        public TREG_Clase()
        {
            id_empresa = 0;
            id_clase = 0;
            des_clase = "";
        }
    }
}
