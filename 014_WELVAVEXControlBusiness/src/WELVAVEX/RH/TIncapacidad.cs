using WELVAVEX.AccesoTablas;
using WELVAVEX.Generales;

namespace WELVAVEX.RH
{
    /// <summary>Rows of RH_Incapacidad, one TRegIncapacidad each.</summary>
    public partial class TIncapacidad : TTablaRegistros<TRegIncapacidad>
    {
        public TIncapacidad(Acceso_Generico pConexion) : base(pConexion, "RH_Incapacidad", "Empresa", "Empleado", "Numero") { }

        /// <summary>Writes Estado and Usuario_Modifica of the leave Cols names.</summary>
        public bool ModificarEstado()
        {
            return Actualizar("ModificarEstado", "Estado", "Usuario_Modifica");
        }

        /// <summary>The leave lines of the employee tied to the periodic lines of pListaIdDetalle ("12,15").</summary>
        public bool Eliminar_PorListaIdDetalle(int pEmpresa, int pEmpleado, string pListaIdDetalle)
        {
            Cols.Empresa = pEmpresa;
            Cols.Empleado = pEmpleado;
            return EliminarPorLista("Eliminar_PorListaIdDetalle", "IdDetalleAP", pListaIdDetalle, "Empresa", "Empleado");
        }

        /// <summary>The leave lines that match Empresa, Empleado, Numero and Estado of pParam.</summary>
        public bool ConsultarDetalleIncapacidadPorEstado(ParamFilter pParam)
        {
            return Listar(pParam);
        }

        /// <summary>The periodic headers of the company in state pEstado of action type pTipoAccion.</summary>
        public bool ConsultaIncapacidadEncabezado(int pEmpresa, string pEstado, string pTipoAccion)
        {
            TAccionPeriodicoEncabezado encabezado = new TAccionPeriodicoEncabezado(_Transaccion.Conexion);
            bool hay = encabezado.ListarPorTipoAccion(pEmpresa, pEstado, pTipoAccion);
            ColsList = encabezado.ColsListComo<TRegIncapacidad>();
            MsgError = encabezado.MsgError;
            return hay;
        }
    }
}
