using WELVAVEX.AccesoTablas;
using WELVAVEX.Generales;

namespace WELVAVEX.Generales
{
    /// <summary>Rows of RH_Tipo_Documentos, one TRegTipoDocumentos each.</summary>
    public partial class TTipoDocumentos : TTablaRegistros<TRegTipoDocumentos>
    {
        public TTipoDocumentos(Acceso_Generico pConexion) : base(pConexion, "RH_Tipo_Documentos", "Empresa", "Id") { }
    }
}
