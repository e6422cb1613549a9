/*
 * Binds USP_Cnf_PreLiquidacionSalario to the shared row engine; Empresa and Empleado in Cols pick
 * the rows that Modificar, Eliminar and ListKey reach.
 */
using WELVAVEX.AccesoTablas;
using WELVAVEX.Generales;

namespace WELVAVEX.Generales
{
    /// <summary>Rows of USP_Cnf_PreLiquidacionSalario, one TRegPreLiquidacionSalario each.</summary>
    public partial class TPreLiquidacionSalario : TTablaRegistros<TRegPreLiquidacionSalario>
    {
        public TPreLiquidacionSalario(Acceso_Generico pConexion) : base(pConexion, "USP_Cnf_PreLiquidacionSalario", "Empresa", "Empleado") { }
    }
}
