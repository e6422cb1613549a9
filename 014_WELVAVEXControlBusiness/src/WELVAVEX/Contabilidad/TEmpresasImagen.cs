/*
 * Gives typed access to CB_EmpresasImagen, with only the inherited members.
 */
using WELVAVEX.AccesoTablas;
using WELVAVEX.Generales;

namespace WELVAVEX.Contabilidad
{
    /// <summary>Rows of CB_EmpresasImagen, one TRegEmpresasImagen each.</summary>
    public partial class TEmpresasImagen : TTablaRegistros<TRegEmpresasImagen>
    {
        /// <summary>
        /// Empresa is the only key column, so there is one row per company.
        /// </summary>
        public TEmpresasImagen(Acceso_Generico pConexion) : base(pConexion, "CB_EmpresasImagen", "Empresa") { }
    }
}
