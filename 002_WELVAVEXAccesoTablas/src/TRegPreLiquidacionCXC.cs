using System.Data.SqlClient;
using WELVAVEX.AccesoDatos;

namespace WELVAVEX.AccesoTablas
{
    /// <summary>
    /// Registro de la tabla USP_Cnf_PreLiquidacionCXC
    /// </summary>
    public class TRegPreLiquidacionCXC
    {
        /// <summary>
        /// Empresa and Empleado match the key fields of the other pre-settlement records.
        /// </summary>
        public int      Empresa                 { get; set; }
        public int      Empleado                { get; set; }
        /// <summary>
        /// TipoCXC is an int starting at zero; TRegTipoCxC keys its rows by an int id.
        /// </summary>
        public int      TipoCXC                 { get; set; }
        /// <summary>
        /// Decimal, starting at zero; its sign is not restricted here.
        /// </summary>
        public decimal  Monto                   { get; set; }
        /// <summary>
        /// Each amount can name its own beneficiary, which starts as empty text.
        /// </summary>
        public string   Beneficiario_CXC        { get; set; }

        public string   MsgError                { get; set; }

        /// <summary>
        /// Constructor para asignar valores por defecto a las propiedades de la tabla
        /// </summary>
        public TRegPreLiquidacionCXC()
        {
            Empresa                 = 0;
            Empleado                = 0;
            TipoCXC                 = 0;
            Monto                   = 0;
            Beneficiario_CXC        = "";

            MsgError                = "";
        }
    }
}
