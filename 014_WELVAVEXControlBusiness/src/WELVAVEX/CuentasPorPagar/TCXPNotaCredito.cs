using WELVAVEX.AccesoTablas;
using WELVAVEX.Generales;

namespace WELVAVEX.CuentasPorPagar
{
    /// <summary>Rows of CXP_NotaCredito, one TRegCXPNota each.</summary>
    public partial class TCXPNotaCredito : TTablaRegistros<TRegCXPNota>
    {
        public TCXPNotaCredito(Acceso_Generico pConexion) : base(pConexion, "CXP_NotaCredito", "ID", "Empresa", "Proveedor", "Moneda") { }
    }
}
