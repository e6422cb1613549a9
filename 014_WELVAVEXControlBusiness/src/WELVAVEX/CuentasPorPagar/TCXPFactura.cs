using WELVAVEX.AccesoTablas;
using WELVAVEX.Generales;

namespace WELVAVEX.CuentasPorPagar
{
    /// <summary>Rows of CXP_Factura, one TRegCXPFactura each.</summary>
    public partial class TCXPFactura : TTablaRegistros<TRegCXPFactura>
    {
        public TCXPFactura(Acceso_Generico pConexion) : base(pConexion, "CXP_Factura", "ID", "Empresa") { }
    }
}
