using WELVAVEX.AccesoTablas;
using WELVAVEX.Generales;

namespace WELVAVEX.Bancos
{
    /// <summary>Rows of CB_BancosInterfazAuxiliares, one TRegCBInterfazAuxiliares each.</summary>
    public partial class TCBInterfazAuxiliares : TTablaRegistros<TRegCBInterfazAuxiliares>
    {
        public TCBInterfazAuxiliares(Acceso_Generico pConexion) : base(pConexion, "CB_BancosInterfazAuxiliares", "Empresa", "ID", "Cuenta", "Fecha") { }
    }
}
