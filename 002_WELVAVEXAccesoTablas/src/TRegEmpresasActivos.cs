/*
 * Holds a company's identity and contact data with free comment text and error text. The
 * constructor starts every string empty and Id at 0.
 */
namespace WELVAVEX.AccesoTablas
{
    using System.Data.SqlClient;
    using WELVAVEX.AccesoDatos;
    
    public class TRegEmpresasActivos
    {
        public int Id { get; set; }
        public string Nombre { get; set; }
        public string Cedula_juridica { get; set; }
        public string Telefono { get; set; }
        public string Direccion { get; set; }
        public string Email { get; set; }
        public string Comentario { get; set; }
        /// <summary>
        /// MsgError is a public field, not a property like the other members, so code that works
        /// only on properties does not see it.
        /// </summary>
        public string MsgError;

        public TRegEmpresasActivos()
        {
            Id = 0;
            Nombre = "";
            Cedula_juridica = "";
            Telefono = "";
            Direccion = "";
            Email = "";
            Comentario ="";
            MsgError = "";
        }
    }
}
