/*
 * Table access for RH_CambioPuestos, keyed by company, employee and action number.
 */
using WELVAVEX.AccesoTablas;
using WELVAVEX.Generales;

namespace WELVAVEX.RH
{
    /// <summary>Rows of RH_CambioPuestos, one TRegCambioPuestos each.</summary>
    public partial class TCambioPuestos : TTablaRegistros<TRegCambioPuestos>
    {
        /// <summary>
        /// The key column names follow the table name, in this order.
        /// </summary>
        public TCambioPuestos(Acceso_Generico pConexion) : base(pConexion, "RH_CambioPuestos", "Empresa", "Empleado", "Numero") { }
    }
}
