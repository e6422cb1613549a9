using System;
using WELVAVEX.AccesoTablas;
using WELVAVEX.Generales;

namespace WELVAVEX.CuentasPorPagar
{
    /// <summary>Rows of CXP_Proveedores, one TRegCXPProveedores each.</summary>
    public partial class TCXPProveedores : TTablaRegistros<TRegCXPProveedores>
    {
        public TCXPProveedores(Acceso_Generico pConexion) : base(pConexion, "CXP_Proveedores", "ID") { }

        /// <summary>A supplier with ID 0 is new: it takes the next ID.</summary>
        public override bool Guardar()
        {
            try
            {
                if (Cols.ID == 0) Cols.ID = Siguiente("ID");
            }
            catch (Exception ex)
            {
                return Fallo(ex.Message, "Guardar");
            }
            return base.Guardar();
        }
    }
}
