/*
 * Gives typed access to CB_CentrosUtilidad, with only the inherited members.
 */
using WELVAVEX.AccesoTablas;
using WELVAVEX.Generales;

namespace WELVAVEX.Contabilidad
{
    /// <summary>Rows of CB_CentrosUtilidad, one TRegCentrosUtilidad each.</summary>
    public partial class TCentrosUtilidad : TTablaRegistros<TRegCentrosUtilidad>
    {
        /// <summary>
        /// ID is the only key column passed to the base.
        /// </summary>
        public TCentrosUtilidad(Acceso_Generico pConexion) : base(pConexion, "CB_CentrosUtilidad", "ID") { }
    }
}
