using WELVAVEX.AccesoTablas;
using WELVAVEX.Generales;

namespace WELVAVEX.CuentasPorCobrar
{
    /// <summary>Rows of CXC_TipoImpuestos, one TRegCXCTipoImpuestos each.</summary>
    public partial class TCXCTipoImpuestos : TTablaRegistros<TRegCXCTipoImpuestos>
    {
        public TCXCTipoImpuestos(Acceso_Generico pConexion) : base(pConexion, "CXC_TipoImpuestos", "Empresa", "Id") { }

        /// <summary>The tax type pId of pEmpresa; when there is none, a record whose MsgError tells why.</summary>
        public TRegCXCTipoImpuestos Consultar(int pEmpresa, int pId)
        {
            Cols.Empresa = pEmpresa;
            Cols.Id = pId;
            if (!ListKey()) Cols = new TRegCXCTipoImpuestos { Empresa = pEmpresa, Id = pId, MsgError = MsgError };
            return Cols;
        }
    }
}
