/*
 * Reads rh_Recargos rows through the generic TTablaRegistros base, keyed on empresa, empleado and
 * numero, and adds one query that keeps only the surcharges whose matching RH_AccionPersonal row
 * has a given state.
 */
using WELVAVEX.AccesoTablas;
using WELVAVEX.Generales;

namespace WELVAVEX.RH
{
    /// <summary>Rows of rh_Recargos, one TRegRecargos each.</summary>
    public partial class TRecargos : TTablaRegistros<TRegRecargos>
    {
        public TRecargos(Acceso_Generico pConexion) : base(pConexion, "rh_Recargos", "empresa", "empleado", "numero") { }

        /// <summary>The surcharges of the company whose personnel action (RH_AccionPersonal) is in state pEstado.</summary>
        public bool ConsultarDetalleRecargoPorEstado(int pEmpresa, string pEstado)
        {
            return Consultar("ConsultarDetalleRecargoPorEstado", smt =>
            {
                // The inner join drops any surcharge with no personnel action row on the same
                // empresa, empleado and numero, the three key columns also given to the base.
                TJoin accion = new TJoin(TTipoJoin.Inner, "RH_AccionPersonal", "AP");
                accion.Where(new TField("AP", "empresa"), OperadoresFiltros.Igual, new TField("A", "empresa"));
                accion.Where(new TField("AP", "empleado"), OperadoresFiltros.Igual, new TField("A", "empleado"));
                accion.Where(new TField("AP", "Numero"), OperadoresFiltros.Igual, new TField("A", "numero"));
                smt.From(accion);
                smt.Where(new TField("A", "empresa"), OperadoresFiltros.Igual, new TValue(pEmpresa));
                smt.Where(new TField("AP", "Estado"), OperadoresFiltros.Igual, new TValue(pEstado));
            });
        }
    }
}
