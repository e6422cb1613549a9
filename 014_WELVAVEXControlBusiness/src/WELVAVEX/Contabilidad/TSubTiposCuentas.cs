/*
 * Table access for the account subtypes table, keyed by ID alone, through the generic table base.
 */
using WELVAVEX.AccesoTablas;
using WELVAVEX.Generales;

namespace WELVAVEX.Contabilidad
{
    /// <summary>Rows of CB_SubTiposCuentas, one TRegSubTiposCuentas each.</summary>
    public partial class TSubTiposCuentas : TTablaRegistros<TRegSubTiposCuentas>
    {
        public TSubTiposCuentas(Acceso_Generico pConexion) : base(pConexion, "CB_SubTiposCuentas", "ID") { }
    }
}
