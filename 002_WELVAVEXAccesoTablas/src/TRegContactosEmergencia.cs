/*
 * Holds one emergency contact's name, phone, email, relationship and address as text, each
 * starting empty so no member is null.
 */
namespace WELVAVEX.AccesoTablas
{
    public class TRegContactosEmergencia
    {
        public string Nombre {get; set;}
        public string Telefono { get; set; }
        public string Email { get; set; }
        public string Parentesco { get; set; }
        public string Direccion { get; set; }

        public TRegContactosEmergencia()
        {
            Nombre = "";
            Telefono = "";
            Email = "";
            Parentesco = "";
            Direccion = "";
        }
    }
}
