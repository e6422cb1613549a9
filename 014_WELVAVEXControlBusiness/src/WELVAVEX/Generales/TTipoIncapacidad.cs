/*
 * Binds RH_TipoIncapacidad to the shared row engine, with the one key column id naming each row to
 * change or delete.
 */
using WELVAVEX.AccesoTablas;
using WELVAVEX.Generales;

namespace WELVAVEX.Generales
{
    /// <summary>Rows of RH_TipoIncapacidad, one TRegTipoIncapacidad each.</summary>
    public partial class TTipoIncapacidad : TTablaRegistros<TRegTipoIncapacidad>
    {
        public TTipoIncapacidad(Acceso_Generico pConexion) : base(pConexion, "RH_TipoIncapacidad", "id") { }
    }
}
