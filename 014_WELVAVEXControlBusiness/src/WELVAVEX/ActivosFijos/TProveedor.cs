using System.Collections.Generic;
using WELVAVEX.AccesoTablas;
using WELVAVEX.Generales;

namespace WELVAVEX.ActivosFijos
{
    /// <summary>Rows of CXP_Proveedores (the suppliers, as accounts payable keeps them), one TREG_Proveedores each.</summary>
    public partial class TProveedor : TTablaRegistros<TREG_Proveedores>
    {
        public TProveedor(Acceso_Generico pConexion) : base(pConexion, "CXP_Proveedores", "ID", "Empresa") { }

        /// <summary>The suppliers that match pParam (Empresa); empty when there are none.</summary>
        public List<TREG_Proveedores> Lista_Web(ParamFilter pParam)
        {
            return Listar(pParam) ? ColsList : new List<TREG_Proveedores>();
        }
    }
}
