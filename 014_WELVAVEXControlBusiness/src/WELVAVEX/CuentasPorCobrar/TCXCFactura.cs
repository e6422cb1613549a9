using WELVAVEX.AccesoTablas;
using WELVAVEX.Generales;

namespace WELVAVEX.CuentasPorCobrar
{
    /// <summary>Rows of CxC_Facturas, one TRegCXCFactura each.</summary>
    public partial class TCXCFactura : TTablaRegistros<TRegCXCFactura>
    {
        public TCXCFactura(Acceso_Generico pConexion) : base(pConexion, "CxC_Facturas", "Empresa", "Numero") { }

        /// <summary>Stores on the invoice of Cols the key and consecutive number the electronic-invoicing service gave it.</summary>
        public bool ActualizarFacturaFE()
        {
            return Actualizar("ActualizarFacturaFE", "NumConsecutivo", "ClaveNumerica");
        }
    }
}
