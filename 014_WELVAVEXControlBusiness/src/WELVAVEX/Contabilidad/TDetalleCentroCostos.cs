/*
 * Gives typed access to CB_DetalleCentroCostos, with only the inherited members.
 */
using WELVAVEX.AccesoTablas;
using WELVAVEX.Generales;

namespace WELVAVEX.Contabilidad
{
    /// <summary>Rows of CB_DetalleCentroCostos, one TRegDetalleCentroCostos each.</summary>
    public partial class TDetalleCentroCostos : TTablaRegistros<TRegDetalleCentroCostos>
    {
        /// <summary>
        /// Centro and Cuenta form the key, so there is one row per centre and account.
        /// </summary>
        public TDetalleCentroCostos(Acceso_Generico pConexion) : base(pConexion, "CB_DetalleCentroCostos", "Centro", "Cuenta") { }
    }
}
