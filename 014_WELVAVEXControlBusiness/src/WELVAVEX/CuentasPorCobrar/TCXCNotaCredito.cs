/*
 * Table access for the receivables notes table, keyed by company, type and number, through the
 * generic base.
 */
using WELVAVEX.AccesoTablas;
using WELVAVEX.Generales;

namespace WELVAVEX.CuentasPorCobrar
{
    /// <summary>Rows of cxc_Notas, one TRegCXCNota each.</summary>
    public partial class TCXCNotaCredito : TTablaRegistros<TRegCXCNota>
    {
        public TCXCNotaCredito(Acceso_Generico pConexion) : base(pConexion, "cxc_Notas", "Empresa", "Tipo", "Numero") { }
    }
}
