/*
 * Holds one currency record per company: id, long and short names, description, and an EsBase flag
 * marking the base currency. The constructor starts numbers at 0, strings as empty and EsBase as
 * false.
 */
namespace WELVAVEX.AccesoTablas
{
    using System.Data.SqlClient;
    
    
    public class TREG_Monedas
    {
        public int ID { get; set; } 
        public int Empresa { get; set; }
        public string Nombre { get; set; }
        public string Nombre_Corto { get; set; }
        public string Descripcion { get; set; }
        public bool EsBase{ get; set; }

        public TREG_Monedas()
        {
            ID=0;
            Empresa=0;
            Nombre_Corto="";
            Nombre="";
            Descripcion="";
            EsBase=false;
        }

    }
}
