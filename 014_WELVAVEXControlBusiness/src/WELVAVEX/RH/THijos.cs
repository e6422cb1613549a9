using WELVAVEX.AccesoTablas;
using WELVAVEX.Generales;

namespace WELVAVEX.RH
{
    /// <summary>Rows of USP_Cnf_Hijos, one TRegHijos each.</summary>
    public partial class THijos : TTablaRegistros<TRegHijos>
    {
        public THijos(Acceso_Generico pConexion) : base(pConexion, "USP_Cnf_Hijos", "Empresa", "Empleado", "Linea") { }

        /// <summary>Deletes the child Cols names; Linea -1 deletes every child of the employee.</summary>
        public override bool Eliminar()
        {
            if (Cols.Linea != -1) return base.Eliminar();
            TDelete smt = new TDelete(_Transaccion.Conexion);
            smt.Table = _Tabla;
            smt.Where(new TField("Empresa"), OperadoresFiltros.Igual, new TValue(Cols.Empresa));
            smt.Where(new TField("Empleado"), OperadoresFiltros.Igual, new TValue(Cols.Empleado));
            return smt.Execute() || Fallo(smt.MSG_Error, "Eliminar");
        }
    }
}
