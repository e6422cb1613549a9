using System.Data.SqlClient;
using WELVAVEX.AccesoDatos;

namespace WELVAVEX.AccesoTablas
{
    /// <summary>
    /// Registro de la tabla USP_Cnf_PreLiquidacionSalario
    /// </summary>
    public class TRegPreLiquidacionSalario
    {
        public int      Empresa                 { get; set; }
        public int      Empleado                { get; set; }
        /// <summary>
        /// IngresoDeduccion is an int and Tipo is text; both start empty or zero.
        /// </summary>
        public int      IngresoDeduccion        { get; set; }
        public string   Tipo                    { get; set; }
        /// <summary>
        /// Decimal amount, starting at zero; no range is enforced here.
        /// </summary>
        public decimal  Monto                   { get; set; }

        /// <summary>
        /// Starts as empty text and holds any error text for the record.
        /// </summary>
        public string   MsgError                { get; set; }

        /// <summary>
        /// Constructor para asignar valores por defecto a las propiedades de la tabla
        /// </summary>
        public TRegPreLiquidacionSalario()
        {
            Empresa                 = 0;
            Empleado                = 0;
            IngresoDeduccion        = 0;
            Tipo                    = "";
            Monto                   = 0;

            MsgError                = "";
        }
    }
}
