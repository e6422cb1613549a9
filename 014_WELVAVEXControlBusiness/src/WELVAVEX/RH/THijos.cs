using WELVAVEX.AccesoTablas;
using WELVAVEX.Generales;

namespace WELVAVEX.RH
{
    /// <summary>Rows of USP_Cnf_Hijos, one TRegHijos each.</summary>
    public partial class THijos : TTablaRegistros<TRegHijos>
    {
        public THijos(Acceso_Generico pConexion) : base(pConexion, "USP_Cnf_Hijos", "Empresa", "Empleado", "Linea") { }
    }
}
