/*
 * Holds a supplier record for a company: numeric ID, code, name and identity number. The
 * constructor starts the numbers at 0 and the strings as empty strings.
 */
namespace WELVAVEX.AccesoTablas
{
    using System.Data.SqlClient;
    using WELVAVEX.AccesoDatos;

    public class TREG_Proveedores
    {
        public int ID { get; set; }
        public int Empresa { get; set; }
        public string Codigo { get; set; }
        public string Nombre { get; set; }
        public string Cedula { get; set; }
        public TREG_Proveedores()
        {
            ID = 0;
            Empresa = 0;
            Codigo = "";
            Nombre = "";
            Cedula = "";
        }
    }
}
