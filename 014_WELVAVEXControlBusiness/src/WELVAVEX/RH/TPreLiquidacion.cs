using WELVAVEX.AccesoTablas;
using WELVAVEX.Generales;

namespace WELVAVEX.RH
{
    /// <summary>Rows of USP_Cnf_PreLiquidacion, one TRegPreLiquidacion each.</summary>
    public partial class TPreLiquidacion : TTablaRegistros<TRegPreLiquidacion>
    {
        public TPreLiquidacion(Acceso_Generico pConexion) : base(pConexion, "USP_Cnf_PreLiquidacion", "Empresa", "Empleado", "Tipo") { }

        /// <summary>Loads into Cols the pre-settlement of the employee Cols names, whatever its Tipo.</summary>
        public bool ConsultarEmpleado()
        {
            return Consultar("ConsultarEmpleado", smt =>
            {
                smt.Where(new TField("A", "Empresa"), OperadoresFiltros.Igual, new TValue(Cols.Empresa));
                smt.Where(new TField("A", "Empleado"), OperadoresFiltros.Igual, new TValue(Cols.Empleado));
            });
        }
    }
}
