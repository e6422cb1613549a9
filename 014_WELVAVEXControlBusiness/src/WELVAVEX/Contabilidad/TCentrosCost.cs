/*
 * Gives typed access to CB_CentrosCost, with only the inherited members.
 */
using WELVAVEX.AccesoTablas;
using WELVAVEX.Generales;

namespace WELVAVEX.Contabilidad
{
    /// <summary>Rows of CB_CentrosCost, one TRegCentrosCost each.</summary>
    public partial class TCentrosCost : TTablaRegistros<TRegCentrosCost>
    {
        /// <summary>
        /// ID is the only key column passed to the base.
        /// </summary>
        public TCentrosCost(Acceso_Generico pConexion) : base(pConexion, "CB_CentrosCost", "ID") { }
    }
}
