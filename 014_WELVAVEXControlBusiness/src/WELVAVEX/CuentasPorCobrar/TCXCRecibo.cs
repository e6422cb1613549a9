/*
 * Table access for the receivables receipts table, keyed by company and number, through the
 * generic table base.
 */
using WELVAVEX.AccesoTablas;
using WELVAVEX.Generales;

namespace WELVAVEX.CuentasPorCobrar
{
    /// <summary>Rows of cxc_Recibos, one TRegCXCRecibo each.</summary>
    public partial class TCXCRecibo : TTablaRegistros<TRegCXCRecibo>
    {
        public TCXCRecibo(Acceso_Generico pConexion) : base(pConexion, "cxc_Recibos", "Empresa", "Numero") { }
    }
}
