/*
 * Binds RH_TipoAccionInformativa to the shared row engine with the single key column id; Modificar
 * writes every other column.
 */
using WELVAVEX.AccesoTablas;
using WELVAVEX.Generales;

namespace WELVAVEX.Generales
{
    /// <summary>Rows of RH_TipoAccionInformativa, one TRegTipoAccionInformativa each.</summary>
    public partial class TTipoAccionInformativa : TTablaRegistros<TRegTipoAccionInformativa>
    {
        public TTipoAccionInformativa(Acceso_Generico pConexion) : base(pConexion, "RH_TipoAccionInformativa", "id") { }
    }
}
