/*
 * Binds the general parameter table to the shared row engine, keyed by parameter name, so each
 * parameter is one name-value row.
 */
using WELVAVEX.AccesoTablas;
using WELVAVEX.Generales;

namespace WELVAVEX.Generales
{
    /// <summary>Rows of Parametro_Generales (name and value), one TRegParamGenerales each.</summary>
    public partial class TParamGenerales : TTablaRegistros<TRegParamGenerales>
    {
        static TParamGenerales() { CamposTabla = new[] { "Parametro_Nombre", "Parametro_Valor" }; }

        public TParamGenerales(Acceso_Generico pConexion) : base(pConexion, "Parametro_Generales", "Parametro_Nombre") { }
    }
}
