/*
 * Binds USP_Cnf_PreLiquidacionCXC to the shared row engine; modify and delete touch the rows
 * matching the Empresa and Empleado in Cols.
 */
using WELVAVEX.AccesoTablas;
using WELVAVEX.Generales;

namespace WELVAVEX.Generales
{
    /// <summary>Rows of USP_Cnf_PreLiquidacionCXC, one TRegPreLiquidacionCXC each.</summary>
    public partial class TPreLiquidacionCXC : TTablaRegistros<TRegPreLiquidacionCXC>
    {
        public TPreLiquidacionCXC(Acceso_Generico pConexion) : base(pConexion, "USP_Cnf_PreLiquidacionCXC", "Empresa", "Empleado") { }
    }
}
