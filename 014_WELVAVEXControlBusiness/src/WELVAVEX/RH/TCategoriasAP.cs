/*
 * Table access for RH_categoriasap, keyed by company, employee and action number.
 */
using WELVAVEX.AccesoTablas;
using WELVAVEX.Generales;

namespace WELVAVEX.RH
{
    /// <summary>Rows of RH_categoriasap, one TRegCategoriasAP each.</summary>
    public partial class TCategoriasAP : TTablaRegistros<TRegCategoriasAP>
    {
        /// <summary>
        /// The table name is passed in lowercase, exactly as written.
        /// </summary>
        public TCategoriasAP(Acceso_Generico pConexion) : base(pConexion, "RH_categoriasap", "Empresa", "Empleado", "Numero") { }
    }
}
