using WELVAVEX.AccesoTablas;
using WELVAVEX.Generales;

namespace WELVAVEX.RH
{
    /// <summary>Rows of RH_Permisos, one TRegPermisos each.</summary>
    public partial class TPermisos : TTablaRegistros<TRegPermisos>
    {
        public TPermisos(Acceso_Generico pConexion) : base(pConexion, "RH_Permisos", "Empresa", "Empleado", "Numero") { }

        /// <summary>Writes Estado and Usuario_Modifica of the permission Cols names.</summary>
        public bool ActualizarEstado()
        {
            return Actualizar("ActualizarEstado", "Estado", "Usuario_Modifica");
        }

        /// <summary>The permission lines of the employee tied to the periodic lines of pListaIdDetalle ("12,15").</summary>
        public bool Eliminar_PorListaIdDetalle(int pEmpresa, int pEmpleado, string pListaIdDetalle)
        {
            Cols.Empresa = pEmpresa;
            Cols.Empleado = pEmpleado;
            return EliminarPorLista("Eliminar_PorListaIdDetalle", "idDetalleAP", pListaIdDetalle, "Empresa", "Empleado");
        }

        /// <summary>The permission lines of the employee of pParam (Empresa, Empleado, Estado).</summary>
        public bool ConsultarDetallePermisosEmpleado(ParamFilter pParam)
        {
            return Listar(pParam);
        }

        /// <summary>The permission lines of one action (Empresa, Empleado, Numero of pParam).</summary>
        public bool ConsultarDetallePermisosEncabezado(ParamFilter pParam)
        {
            return Listar(pParam);
        }
    }
}
