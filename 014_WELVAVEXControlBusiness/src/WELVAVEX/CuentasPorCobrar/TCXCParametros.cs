using WELVAVEX.AccesoTablas;
using WELVAVEX.Generales;

namespace WELVAVEX.CuentasPorCobrar
{
    /// <summary>Rows of CxC_Parametros, one TRegCXCParametros per company.</summary>
    public partial class TCXCParametros : TTablaRegistros<TRegCXCParametros>
    {
        public TCXCParametros(Acceso_Generico pConexion) : base(pConexion, "CxC_Parametros", "Empresa") { }

        /// <summary>The settings of pEmpresa; when there are none, a record whose MsgError tells why.</summary>
        public TRegCXCParametros Consultar(int pEmpresa)
        {
            Cols.Empresa = pEmpresa;
            if (!ListKey()) Cols = new TRegCXCParametros { Empresa = pEmpresa, MsgError = MsgError };
            return Cols;
        }
    }
}
