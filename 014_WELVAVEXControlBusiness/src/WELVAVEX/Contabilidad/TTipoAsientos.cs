using WELVAVEX.AccesoTablas;
using WELVAVEX.Generales;

namespace WELVAVEX.Contabilidad
{
    /// <summary>Rows of Tipo_Asientos (as 024 reads it), one TRegTipoAsientos each.</summary>
    public partial class TTipoAsientos : TTablaRegistros<TRegTipoAsientos>
    {
        public TTipoAsientos(Acceso_Generico pConexion) : base(pConexion, "Tipo_Asientos", "ID", "Empresa") { }
    }
}
