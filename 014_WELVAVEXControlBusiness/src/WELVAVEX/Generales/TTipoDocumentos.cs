/*
 * Binds USP_Cnf_TipoDocumento to the shared row engine; Empresa and Id in Cols name the row for
 * update, delete and key lookup.
 */
using WELVAVEX.AccesoTablas;
using WELVAVEX.Generales;

namespace WELVAVEX.Generales
{
    /// <summary>Rows of USP_Cnf_TipoDocumento, one TRegTipoDocumentos each.</summary>
    public partial class TTipoDocumentos : TTablaRegistros<TRegTipoDocumentos>
    {
        public TTipoDocumentos(Acceso_Generico pConexion) : base(pConexion, "USP_Cnf_TipoDocumento", "Empresa", "Id") { }
    }
}
