using System;
using WELVAVEX.AccesoTablas;
using WELVAVEX.Generales;

namespace WELVAVEX.CuentasPorCobrar
{
    /// <summary>Rows of cxc_Clientes, one TRegCXCClientes each.</summary>
    public partial class TCXCClientes : TTablaRegistros<TRegCXCClientes>
    {
        public TCXCClientes(Acceso_Generico pConexion) : base(pConexion, "cxc_Clientes", "Empresa", "ID") { }

        /// <summary>A customer with ID 0 is new: it takes the next ID of its company.</summary>
        public override bool Guardar()
        {
            try
            {
                if (Cols.ID == 0) Cols.ID = Siguiente("ID", "Empresa");
            }
            catch (Exception ex)
            {
                return Fallo(ex.Message, "Guardar");
            }
            return base.Guardar();
        }
    }
}
