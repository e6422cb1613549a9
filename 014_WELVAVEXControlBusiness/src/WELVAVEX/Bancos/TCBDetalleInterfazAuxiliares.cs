/*
 * Gives the TTablaRegistros base the table CB_BancosDetalleInterfazAuxiliares, with Empresa as its
 * only key column; no operations are declared here.
 */
using WELVAVEX.AccesoTablas;
using WELVAVEX.Generales;

namespace WELVAVEX.Bancos
{
    /// <summary>Rows of CB_BancosDetalleInterfazAuxiliares, one TRegCBDetalleInterfazAuxiliares each.</summary>
    public partial class TCBDetalleInterfazAuxiliares : TTablaRegistros<TRegCBDetalleInterfazAuxiliares>
    {
        public TCBDetalleInterfazAuxiliares(Acceso_Generico pConexion) : base(pConexion, "CB_BancosDetalleInterfazAuxiliares", "Empresa") { }
    }
}
