/*
 * Gives typed access to CB_DatosGenerales, with only the inherited members.
 */
using WELVAVEX.AccesoTablas;
using WELVAVEX.Generales;

namespace WELVAVEX.Contabilidad
{
    /// <summary>Rows of CB_DatosGenerales, one TRegDatosGenerales each.</summary>
    public partial class TDatosGenerales : TTablaRegistros<TRegDatosGenerales>
    {
        /// <summary>
        /// Only the table name is passed; unlike the other tables, no key column is named.
        /// </summary>
        public TDatosGenerales(Acceso_Generico pConexion) : base(pConexion, "CB_DatosGenerales") { }
    }
}
