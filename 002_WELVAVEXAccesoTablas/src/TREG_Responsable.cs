/*
 * Holds a responsible employee for a company, with the name split into given name and two surnames
 * plus a separate Responsable_Nombre string. Nothing here builds Responsable_Nombre from the
 * parts, so a caller must fill it itself.
 */
namespace WELVAVEX.AccesoTablas
{
    public class TREG_Responsable
    {
        public int Empresa { get; set; }
        public int Responsable_empleado { get; set; }
        public string Nombre { get; set; }
        public string Apellido1 { get; set; }
        public string Apellido2 { get; set; }
        public string Responsable_Nombre { get; set; }
        public TREG_Responsable()
        {
            Empresa = 0;
            Responsable_empleado = 0;
            Responsable_Nombre = "";
            Nombre = "";
            Apellido1 = "";
            Apellido2 = "";
        }
    }
}
