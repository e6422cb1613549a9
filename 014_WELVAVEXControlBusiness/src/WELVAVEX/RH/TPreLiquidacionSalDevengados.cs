/*
 * Table access for USP_Cnf_PreLiquidacionSalDevengados, keyed by company, employee and Mes.
 */
using WELVAVEX.AccesoTablas;
using WELVAVEX.Generales;

namespace WELVAVEX.RH
{
    /// <summary>Rows of USP_Cnf_PreLiquidacionSalDevengados, one TRegPreLiquidacionSalDevengados each.</summary>
    public partial class TPreLiquidacionSalDevengados : TTablaRegistros<TRegPreLiquidacionSalDevengados>
    {
        /// <summary>
        /// Mes is part of the key, so each employee holds one row per month.
        /// </summary>
        public TPreLiquidacionSalDevengados(Acceso_Generico pConexion) : base(pConexion, "USP_Cnf_PreLiquidacionSalDevengados", "Empresa", "Empleado", "Mes") { }
    }
}
