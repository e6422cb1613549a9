/*
 * Binds Parametro_Cadena to the shared row engine; Emp_Id plus Cadena_Id pick the row that modify,
 * delete and key lookup touch.
 */
using WELVAVEX.AccesoTablas;
using WELVAVEX.Generales;

namespace WELVAVEX.Generales
{
    /// <summary>Rows of Parametro_Cadena, one TRegParametroCadena each.</summary>
    public partial class TParametroCadena : TTablaRegistros<TRegParametroCadena>
    {
        public TParametroCadena(Acceso_Generico pConexion) : base(pConexion, "Parametro_Cadena", "Emp_Id", "Cadena_Id") { }
    }
}
