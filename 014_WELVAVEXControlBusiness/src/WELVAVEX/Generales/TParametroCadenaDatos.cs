/*
 * Binds GE_ParametroCadenaDatos to the shared row engine; ListKey loads the row whose Emp_Id and
 * Cadena_Id equal those set in Cols.
 */
using WELVAVEX.AccesoTablas;
using WELVAVEX.Generales;

namespace WELVAVEX.Generales
{
    /// <summary>Rows of GE_ParametroCadenaDatos, one TRegParametroCadenaDatos each.</summary>
    public partial class TParametroCadenaDatos : TTablaRegistros<TRegParametroCadenaDatos>
    {
        public TParametroCadenaDatos(Acceso_Generico pConexion) : base(pConexion, "GE_ParametroCadenaDatos", "Emp_Id", "Cadena_Id") { }
    }
}
