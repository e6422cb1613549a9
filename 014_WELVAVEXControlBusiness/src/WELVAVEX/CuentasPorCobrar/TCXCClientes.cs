using WELVAVEX.AccesoTablas;
using WELVAVEX.Generales;

namespace WELVAVEX.CuentasPorCobrar
{
    /// <summary>Rows of cxc_Clientes, one TRegCXCClientes each.</summary>
    public partial class TCXCClientes : TTablaRegistros<TRegCXCClientes>
    {
        public TCXCClientes(Acceso_Generico pConexion) : base(pConexion, "cxc_Clientes", "Empresa", "ID") { }
    }
}
