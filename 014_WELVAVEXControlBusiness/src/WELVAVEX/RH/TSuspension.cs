using WELVAVEX.AccesoTablas;
using WELVAVEX.Generales;

namespace WELVAVEX.RH
{
    /// <summary>Rows of RH_Suspencion, one TRegSuspension each.</summary>
    public partial class TSuspension : TTablaRegistros<TRegSuspension>
    {
        public TSuspension(Acceso_Generico pConexion) : base(pConexion, "RH_Suspencion", "Empresa", "Empleado", "Numero") { }

        /// <summary>Writes Estado and Usuario_Modifica of the suspension Cols names.</summary>
        public bool ModificarEstado()
        {
            return Actualizar("ModificarEstado", "Estado", "Usuario_Modifica");
        }

        /// <summary>The suspension lines of the employee tied to the periodic lines of pListaIdDetalle ("12,15").</summary>
        public bool Eliminar_PorListaIdDetalle(int pEmpresa, int pEmpleado, string pListaIdDetalle)
        {
            Cols.Empresa = pEmpresa;
            Cols.Empleado = pEmpleado;
            return EliminarPorLista("Eliminar_PorListaIdDetalle", "idDetalleAP", pListaIdDetalle, "Empresa", "Empleado");
        }

        /// <summary>The suspension lines that match Empresa, Empleado, Numero and Estado of pParam.</summary>
        public bool ConsultarDetalleSuspensionPorEstado(ParamFilter pParam)
        {
            return Listar(pParam);
        }

        /// <summary>The periodic headers of the company in state pEstado of action type pTipoAccion.</summary>
        public bool ConsultaSuspensionEncabezado(int pEmpresa, string pEstado, string pTipoAccion)
        {
            TAccionPeriodicoEncabezado encabezado = new TAccionPeriodicoEncabezado(_Transaccion.Conexion);
            bool hay = encabezado.ListarPorTipoAccion(pEmpresa, pEstado, pTipoAccion);
            ColsList = encabezado.ColsListComo<TRegSuspension>();
            MsgError = encabezado.MsgError;
            return hay;
        }
    }
}
