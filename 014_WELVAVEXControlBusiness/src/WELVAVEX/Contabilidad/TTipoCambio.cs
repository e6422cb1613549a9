/*
 * Table access for the exchange-rate table, keyed by company and currency, through the generic
 * table base.
 */
using WELVAVEX.AccesoTablas;
using WELVAVEX.Generales;

namespace WELVAVEX.Contabilidad
{
    /// <summary>Rows of CB_TipoCambio, one TRegTipoCambio each.</summary>
    public partial class TTipoCambio : TTablaRegistros<TRegTipoCambio>
    {
        public TTipoCambio(Acceso_Generico pConexion) : base(pConexion, "CB_TipoCambio", "Empresa", "Moneda") { }
    }
}
