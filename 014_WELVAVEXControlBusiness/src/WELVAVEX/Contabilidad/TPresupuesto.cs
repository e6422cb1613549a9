/*
 * Table access for the budget table, keyed by company, account and cost center, through the
 * generic base.
 */
using WELVAVEX.AccesoTablas;
using WELVAVEX.Generales;

namespace WELVAVEX.Contabilidad
{
    /// <summary>Rows of CB_Presupuesto, one TRegPresupuesto each.</summary>
    public partial class TPresupuesto : TTablaRegistros<TRegPresupuesto>
    {
        public TPresupuesto(Acceso_Generico pConexion) : base(pConexion, "CB_Presupuesto", "Empresa", "Cuenta", "Centro_Costo") { }
    }
}
