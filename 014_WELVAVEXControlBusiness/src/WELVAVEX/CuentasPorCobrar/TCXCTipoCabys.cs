using WELVAVEX.AccesoTablas;
using WELVAVEX.Generales;

namespace WELVAVEX.CuentasPorCobrar
{
    /// <summary>Rows of CXC_TipoCabys, one TRegCXCTipoCabys each.</summary>
    public partial class TCXCTipoCabys : TTablaRegistros<TRegCXCTipoCabys>
    {
        public TCXCTipoCabys(Acceso_Generico pConexion) : base(pConexion, "CXC_TipoCabys", "Cabys_id") { }

        /// <summary>The CABYS type pCabys_id; when there is none, a record whose MsgError tells why.</summary>
        public TRegCXCTipoCabys Consultar(int pCabys_id)
        {
            Cols.Cabys_id = pCabys_id;
            if (!ListKey()) Cols = new TRegCXCTipoCabys { Cabys_id = pCabys_id, MsgError = MsgError };
            return Cols;
        }
    }
}
