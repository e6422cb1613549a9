/*
 * Table access for the reconciliation modules table, keyed by module name and constant, through
 * the generic base.
 */
using WELVAVEX.AccesoTablas;
using WELVAVEX.Generales;

namespace WELVAVEX.Contabilidad
{
    /// <summary>Rows of CB_ModulosConcilia, one TRegModulosConcilia each.</summary>
    public partial class TModulosConcilia : TTablaRegistros<TRegModulosConcilia>
    {
        public TModulosConcilia(Acceso_Generico pConexion) : base(pConexion, "CB_ModulosConcilia", "Modulo_Nombre", "Modulo_Constante") { }
    }
}
