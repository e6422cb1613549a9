using System.Collections.Generic;
using WELVAVEX.AccesoTablas;

namespace WELVAVEX.Generales
{
    /// <summary>
    /// Rows of RH_CargaAumento_Excel_Detalle, one TRegCargaAumentoExcelDetalle each: the employees
    /// of a batch raise file (Empresa, Id) with the suggested and the applied amount.
    /// </summary>
    public class TCargaAumentoExcelDetalle : TTablaRegistros<TRegCargaAumentoExcelDetalle>
    {
        public TCargaAumentoExcelDetalle(Acceso_Generico pConexion) : base(pConexion, "RH_CargaAumento_Excel_Detalle", "Empresa", "Id", "Empleado") { }

        public TRegCargaAumentoExcelDetalle ColsDetalle { get { return Cols; } set { Cols = value; } }
        public List<TRegCargaAumentoExcelDetalle> ColsListDetalle { get { return ColsList; } set { ColsList = value; } }

        public bool GuardarDetalle()
        {
            return Guardar();
        }

        /// <summary>Deletes the employee's row of the file, or every row of it when Empleado is 0.</summary>
        public bool EliminarDetalle()
        {
            try
            {
                TDelete smt = new TDelete(_Transaccion.Conexion);
                smt.Table = _Tabla;
                smt.Where(new TField("Empresa"), OperadoresFiltros.Igual, new TValue(Cols.Empresa));
                smt.Where(new TField("Id"), OperadoresFiltros.Igual, new TValue(Cols.Id));
                if (Cols.Empleado > 0)
                    smt.Where(new TField("Empleado"), OperadoresFiltros.Igual, new TValue(Cols.Empleado));
                return smt.Execute() || Fallo(smt.MSG_Error, "EliminarDetalle");
            }
            catch (System.Exception ex)
            {
                return Fallo(ex.Message, "EliminarDetalle");
            }
        }

        /// <summary>The rows of the file pParam names (Empresa, Id).</summary>
        public bool ListarDetalle(ParamFilter pParam)
        {
            return Listar(pParam);
        }

        /// <summary>Writes the personnel action generated for the employee's row.</summary>
        public bool ActualizarArchivoDetalle()
        {
            return Actualizar("ActualizarArchivoDetalle", "AccionGenerada");
        }

        /// <summary>Writes the amount to apply to the employee's row.</summary>
        public bool ActualizarArchivoDetalleMontoAplica()
        {
            return Actualizar("ActualizarArchivoDetalleMontoAplica", "MontoAplica", "Usuario_Modifica");
        }
    }
}
