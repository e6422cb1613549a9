/*
 * Gives the TTablaRegistros base the table CB_BancosInterfazNotasDetalle, so each row is addressed
 * by the key Empresa, Nota and Linea.
 */
using WELVAVEX.AccesoTablas;
using WELVAVEX.Generales;

namespace WELVAVEX.Bancos
{
    /// <summary>Rows of CB_BancosInterfazNotasDetalle, one TRegCBInterfazNotasDetalle each.</summary>
    public partial class TCBInterfazNotasDetalle : TTablaRegistros<TRegCBInterfazNotasDetalle>
    {
        public TCBInterfazNotasDetalle(Acceso_Generico pConexion) : base(pConexion, "CB_BancosInterfazNotasDetalle", "Empresa", "Nota", "Linea") { }
    }
}
