/*
 * Gives the TTablaRegistros base the table CB_BancosInterfazNotas and its key columns Empresa, ID,
 * Tipo and Cuenta.
 */
using WELVAVEX.AccesoTablas;
using WELVAVEX.Generales;

namespace WELVAVEX.Bancos
{
    /// <summary>Rows of CB_BancosInterfazNotas, one TRegCBInterfazNotas each.</summary>
    public partial class TCBInterfazNotas : TTablaRegistros<TRegCBInterfazNotas>
    {
        public TCBInterfazNotas(Acceso_Generico pConexion) : base(pConexion, "CB_BancosInterfazNotas", "Empresa", "ID", "Tipo", "Cuenta") { }
    }
}
