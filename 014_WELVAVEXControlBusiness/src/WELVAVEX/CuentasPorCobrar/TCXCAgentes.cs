/*
 * Table access for the receivables agents table, keyed by company and ID, through the generic
 * table base.
 */
using WELVAVEX.AccesoTablas;
using WELVAVEX.Generales;

namespace WELVAVEX.CuentasPorCobrar
{
    /// <summary>Rows of cxc_Agentes, one TRegCXCAgentes each.</summary>
    public partial class TCXCAgentes : TTablaRegistros<TRegCXCAgentes>
    {
        public TCXCAgentes(Acceso_Generico pConexion) : base(pConexion, "cxc_Agentes", "Empresa", "ID") { }
    }
}
