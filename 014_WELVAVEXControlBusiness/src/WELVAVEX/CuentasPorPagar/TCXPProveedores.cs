using WELVAVEX.AccesoTablas;
using WELVAVEX.Generales;

namespace WELVAVEX.CuentasPorPagar
{
    /// <summary>Rows of CXP_Proveedores, one TRegCXPProveedores each.</summary>
    public partial class TCXPProveedores : TTablaRegistros<TRegCXPProveedores>
    {
        public TCXPProveedores(Acceso_Generico pConexion) : base(pConexion, "CXP_Proveedores", "ID", "Empresa", "Codigo") { }
    }
}
