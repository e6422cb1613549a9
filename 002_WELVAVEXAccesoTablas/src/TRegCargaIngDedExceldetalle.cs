/*
 * Holds one detail row of a bulk load, matching a Cedula and name to an employee with a MontoPorc
 * value, an applied amount, a Vigencia number, and the IngDed code and type it belongs to.
 */
namespace WELVAVEX.AccesoTablas
{
    public class TRegCargaIngDedExceldetalle
    {
        public int Empresa { get; set; }
        public int ID { get; set; }      
        public string Cedula { get; set; }
        public string Nombre { get; set; }
        public int Empleado { get; set; }
        public decimal MontoPorc { get; set; }
        public decimal MontoAplica { get; set; }
        public int Vigencia { get; set; }
        public int IngDed { get; set; }
        public string Tipo { get; set; } 
        public string MsgError { get; set; }
        
        /// <summary>
        /// Every member starts at zero or empty.
        /// </summary>
        public TRegCargaIngDedExceldetalle()
        {
            Empresa = 0;
            ID = 0;         
            Cedula = "";
            Nombre = "";
            Empleado = 0;
            MontoPorc = 0.0M; 
            MontoAplica = 0.0M;
            Vigencia = 0;
            IngDed = 0;
            Tipo = "";
            MsgError = "";
        }
    }
}
