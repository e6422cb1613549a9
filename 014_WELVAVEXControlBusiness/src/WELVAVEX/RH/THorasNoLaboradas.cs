/*
 * Two queries over unworked hours, both through Consultar, with A as the alias of this table. One
 * joins the personnel action to filter by its state; the other filters by a date range.
 */
using WELVAVEX.AccesoTablas;
using WELVAVEX.Generales;

namespace WELVAVEX.RH
{
    /// <summary>Rows of USP_Cnf_HorasNoLaboradas, one TRegHorasNoLaboradas each.</summary>
    public partial class THorasNoLaboradas : TTablaRegistros<TRegHorasNoLaboradas>
    {
        /// <summary>
        /// Fecha is in the key, so one action can hold one row per date.
        /// </summary>
        public THorasNoLaboradas(Acceso_Generico pConexion) : base(pConexion, "USP_Cnf_HorasNoLaboradas", "Empresa", "Empleado", "Numero", "Fecha") { }

        /// <summary>
        /// The hours of the employee of pParam whose personnel action (RH_AccionPersonal) is in
        /// state pParam.Estado (any state when it is empty).
        /// </summary>
        public bool ConsultarDetalleEmpleadoEstado(ParamFilter pParam)
        {
            return Consultar("ConsultarDetalleEmpleadoEstado", smt =>
            {
                // An inner join, so hours without a matching RH_AccionPersonal row are left out.
                TJoin accion = new TJoin(TTipoJoin.Inner, "RH_AccionPersonal", "AP");
                // The join matches on company, employee and action number together.
                accion.Where(new TField("AP", "empresa"), OperadoresFiltros.Igual, new TField("A", "Empresa"));
                accion.Where(new TField("AP", "empleado"), OperadoresFiltros.Igual, new TField("A", "Empleado"));
                accion.Where(new TField("AP", "Numero"), OperadoresFiltros.Igual, new TField("A", "Numero"));
                smt.From(accion);
                // Empresa and Empleado are always filtered, even when zero.
                smt.Where(new TField("A", "Empresa"), OperadoresFiltros.Igual, new TValue(pParam.Empresa));
                smt.Where(new TField("A", "Empleado"), OperadoresFiltros.Igual, new TValue(pParam.Empleado));
                // A null or empty Estado adds no filter, so actions in any state count.
                if (!string.IsNullOrEmpty(pParam.Estado))
                    smt.Where(new TField("AP", "Estado"), OperadoresFiltros.Igual, new TValue(pParam.Estado));
            });
        }

        /// <summary>The hours of the company (and employee, when given) dated FechaDesde..FechaHasta of pParam.</summary>
        public bool ConsultarPorFecha(ParamFilter pParam)
        {
            return Consultar("ConsultarPorFecha", smt =>
            {
                smt.Where(new TField("A", "Empresa"), OperadoresFiltros.Igual, new TValue(pParam.Empresa));
                // An Empleado of 0 or less drops the employee filter and lists the whole company.
                if (pParam.Empleado > 0)
                    smt.Where(new TField("A", "Empleado"), OperadoresFiltros.Igual, new TValue(pParam.Empleado));
                // Both bounds are inclusive: FechaDesde 1 March and FechaHasta 31 March keep rows
                // dated on either day.
                smt.Where(new TField("A", "Fecha"), OperadoresFiltros.MayorOIgual, new TValue(pParam.FechaDesde));
                smt.Where(new TField("A", "Fecha"), OperadoresFiltros.MenorOIgual, new TValue(pParam.FechaHasta));
            });
        }
    }
}
