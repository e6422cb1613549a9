/*
 * Gives RH_Traslado rows the generic TTablaRegistros behaviour, keyed on Empresa, Empleado and
 * Numero, with no added queries.
 */
using WELVAVEX.AccesoTablas;
using WELVAVEX.Generales;

namespace WELVAVEX.RH
{
    /// <summary>Rows of RH_Traslado, one TRegTraslado each.</summary>
    public partial class TTraslado : TTablaRegistros<TRegTraslado>
    {
        public TTraslado(Acceso_Generico pConexion) : base(pConexion, "RH_Traslado", "Empresa", "Empleado", "Numero") { }
    }
}
