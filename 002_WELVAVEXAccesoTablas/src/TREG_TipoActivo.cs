/*
 * Holds an asset type keyed by company and type id; Id_Clase ties it to a TREG_Clase, and the
 * constructor starts everything at 0 or empty.
 */
namespace WELVAVEX.AccesoTablas
{
    public class TREG_TipoActivo
    {
        public int Id_Empresa { get; set; }
        public int Id_Tipo { get; set; }
        public int Id_Clase { get; set; }
        public string Des_tipo { get; set; }
        
        public TREG_TipoActivo()
        {
            Id_Empresa = 0;
            Id_Tipo = 0;
            Id_Clase = 0;
            Des_tipo = "";
        }
    }
}
