/*
 * Holds a department keyed by company, area and its own id; the Area field links it to an area id,
 * and the constructor starts all ids at 0 and the description as an empty string.
 */
namespace WELVAVEX.AccesoTablas
{
    public class TREG_DepartamentoActivo
    {
        public int Empresa { get; set; }
        public int Area { get; set; }
        public int Id { get; set; }
        public string Descripcion { get; set; }
        
        public TREG_DepartamentoActivo()
        {
            Empresa = 0;
            Area = 0;
            Id = 0;
            Descripcion = "";
        }
    }
}
