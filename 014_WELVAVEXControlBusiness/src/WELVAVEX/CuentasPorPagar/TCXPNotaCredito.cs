using System;
using WELVAVEX.AccesoTablas;
using WELVAVEX.Generales;

namespace WELVAVEX.CuentasPorPagar
{
    /// <summary>Rows of CXP_NotaCredito, one TRegCXPNota each.</summary>
    public partial class TCXPNotaCredito : TTablaRegistros<TRegCXPNota>
    {
        public TCXPNotaCredito(Acceso_Generico pConexion) : base(pConexion, "CXP_NotaCredito", "ID", "Empresa", "Proveedor", "Moneda") { }

        /// <summary>A note with ID 0 is new: it takes the next ID of its company.</summary>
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
