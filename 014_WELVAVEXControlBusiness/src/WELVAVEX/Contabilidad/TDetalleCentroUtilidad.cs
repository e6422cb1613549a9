/*
 * Gives typed access to CB_DetalleCentroUtilidad, with only the inherited members.
 */
using WELVAVEX.AccesoTablas;
using WELVAVEX.Generales;

namespace WELVAVEX.Contabilidad
{
    /// <summary>Rows of CB_DetalleCentroUtilidad, one TRegDetalleCentroUtilidad each.</summary>
    public partial class TDetalleCentroUtilidad : TTablaRegistros<TRegDetalleCentroUtilidad>
    {
        /// <summary>
        /// The key is Centro, TipoRef and Referencia, so there is one row per centre and reference.
        /// </summary>
        public TDetalleCentroUtilidad(Acceso_Generico pConexion) : base(pConexion, "CB_DetalleCentroUtilidad", "Centro", "TipoRef", "Referencia") { }
    }
}
