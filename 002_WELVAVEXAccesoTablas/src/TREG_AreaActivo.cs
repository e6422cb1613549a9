/*
 * Holds an area's numeric id and description; the constructor starts them at 0 and an empty
 * string.
 */
namespace WELVAVEX.AccesoTablas
{
    public class TREG_AreaActivo
    {
        public int Id { get; set; }
        public string Descripcion { get; set; }
        
        public TREG_AreaActivo()
        {
            Id = 0;
            Descripcion = "";
        }
    }
}
