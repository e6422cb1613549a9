using WELVAVEX.AccesoTablas;
using WELVAVEX.Generales;

namespace WELVAVEX.Generales
{
    /// <summary>Rows of GE_Modulos, one TRegModulos each.</summary>
    public partial class TModulos : TTablaRegistros<TRegModulos>
    {
        public TModulos(Acceso_Generico pConexion) : base(pConexion, "GE_Modulos", "ID") { }
    }
}
