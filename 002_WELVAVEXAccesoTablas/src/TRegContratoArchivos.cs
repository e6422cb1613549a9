/*
 * Holds one file link for a contract, or for one asset within it: company, contract and asset ids,
 * the file location string, and the creating and modifying users. The constructor starts the ids
 * at 0 and the strings empty.
 */
using System.Data.SqlClient;
using WELVAVEX.AccesoDatos; 

namespace WELVAVEX.AccesoTablas
{
    public class TRegContratoArchivos
    {
        public int Empresa { get; set; }
        public int Contrato_id { get; set; }
        public int Activo_id { get; set; }
        public string URL_Imagen { get; set; }
        public string Usuario_crea { get; set; }
        public string Usuario_modifica { get; set; }

        public TRegContratoArchivos()
        {
            Empresa=0;
            Contrato_id=0;
            Activo_id = 0;
            URL_Imagen="";
            Usuario_crea="";
            Usuario_modifica="";
        }
    }
}
