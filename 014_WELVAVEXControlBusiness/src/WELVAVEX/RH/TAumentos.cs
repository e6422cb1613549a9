/*
 * Table access for RH_Aumentos, keyed by company, employee, action number and Tipo.
 */
using WELVAVEX.AccesoTablas;
using WELVAVEX.Generales;

namespace WELVAVEX.RH
{
    /// <summary>Rows of RH_Aumentos, one TRegAumento each.</summary>
    public partial class TAumentos : TTablaRegistros<TRegAumento>
    {
        /// <summary>
        /// Tipo is part of the key, so one action can hold one raise row per Tipo.
        /// </summary>
        public TAumentos(Acceso_Generico pConexion) : base(pConexion, "RH_Aumentos", "Empresa", "Empleado", "Numero", "Tipo") { }
    }
}
