/*
 * Table access for the accounting parameters table, keyed by company and entry type, through the
 * generic base.
 */
using WELVAVEX.AccesoTablas;
using WELVAVEX.Generales;

namespace WELVAVEX.Contabilidad
{
    /// <summary>Rows of CB_Parametros, one TRegParametros each.</summary>
    public partial class TParametros : TTablaRegistros<TRegParametros>
    {
        public TParametros(Acceso_Generico pConexion) : base(pConexion, "CB_Parametros", "Empresa", "TipoAsiento") { }
    }
}
