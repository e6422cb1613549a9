/*
 * Holds one document entry for an employee entirely as text: type, name, description, a date
 * string and grade, all starting empty.
 */
namespace WELVAVEX.AccesoTablas
{
    public class TRegDocumentoEmpleado
    {
        public string TipoDocumento { get; set; }
        public string Nombre { get; set; }
        public string Descripcion { get; set; }
        public string Fecha { get; set; }
        public string Grado { get; set; }

        public TRegDocumentoEmpleado()
        {
            TipoDocumento = "";
            Nombre = "";
            Descripcion = "";
            Fecha = "";
            Grado = "";
        }
    }
}
