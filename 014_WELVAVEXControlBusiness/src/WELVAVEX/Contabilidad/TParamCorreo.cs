/*
 * Table access for the mail parameters table, keyed by company only, through the generic table
 * base.
 */
using WELVAVEX.AccesoTablas;
using WELVAVEX.Generales;

namespace WELVAVEX.Contabilidad
{
    /// <summary>Rows of CB_ParamCorreo, one TRegParamCorreo each.</summary>
    public partial class TParamCorreo : TTablaRegistros<TRegParamCorreo>
    {
        public TParamCorreo(Acceso_Generico pConexion) : base(pConexion, "CB_ParamCorreo", "Empresa") { }
    }
}
