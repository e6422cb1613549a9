/*
 * Table access for RH_AumentosRetroactivos, one record type per row.
 */
using WELVAVEX.AccesoTablas;
using WELVAVEX.Generales;

namespace WELVAVEX.RH
{
    /// <summary>Rows of RH_AumentosRetroactivos, one TRegAumentosRetroactivos each.</summary>
    public partial class TAumentosRetroActivos : TTablaRegistros<TRegAumentosRetroactivos>
    {
        /// <summary>
        /// Only Empresa is passed as a key column.
        /// </summary>
        public TAumentosRetroActivos(Acceso_Generico pConexion) : base(pConexion, "RH_AumentosRetroactivos", "Empresa") { }
    }
}
