/*
 * Binds USP_Cnf_TipoCXC to the shared row engine, keyed by company plus id rather than by id
 * alone.
 */
using WELVAVEX.AccesoTablas;
using WELVAVEX.Generales;

namespace WELVAVEX.Generales
{
    /// <summary>Rows of USP_Cnf_TipoCXC, one TRegTipoCxC each.</summary>
    public partial class TTipoCxC : TTablaRegistros<TRegTipoCxC>
    {
        public TTipoCxC(Acceso_Generico pConexion) : base(pConexion, "USP_Cnf_TipoCXC", "Empresa", "id") { }
    }
}
