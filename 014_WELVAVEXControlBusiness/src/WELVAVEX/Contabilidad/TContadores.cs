using WELVAVEX.AccesoTablas;
using WELVAVEX.Generales;

namespace WELVAVEX.Contabilidad
{
    /// <summary>Rows of CB_Contadores, one TRegContadores each: one counter per company, period start and name.</summary>
    public partial class TContadores : TTablaRegistros<TRegContadores>
    {
        public TContadores(Acceso_Generico pConexion) : base(pConexion, "CB_Contadores", "Empresa", "InicioPeriodo", "Nombre") { }
    }
}
