/*
 * Deletes the retroactive raise rows of one employee created under one personnel action number,
 * taking the filter values from Cols.
 */
using System;
using WELVAVEX.AccesoTablas;

namespace WELVAVEX.RH
{
    public partial class TAumentosRetroActivos
    {
        /// <summary>Deletes the retroactive lines the personnel action Cols.NumeroAP of the employee made.</summary>
        public bool EliminarEmpleadoNumeroAP()
        {
            try
            {
                // The filter is NumeroAP rather than the key, so every row of that action for the
                // employee goes, whatever payroll it applies to.
                TDelete smt = new TDelete(_Transaccion.Conexion);
                smt.Table = _Tabla;
                smt.Where(new TField("Empresa"), OperadoresFiltros.Igual, new TValue(Cols.Empresa));
                smt.Where(new TField("Empleado"), OperadoresFiltros.Igual, new TValue(Cols.Empleado));
                smt.Where(new TField("NumeroAP"), OperadoresFiltros.Igual, new TValue(Cols.NumeroAP));
                return smt.Execute() || Fallo(smt.MSG_Error, "EliminarEmpleadoNumeroAP");
            }
            catch (Exception ex)
            {
                // Exceptions end in Fallo like a failed Execute.
                return Fallo(ex.Message, "EliminarEmpleadoNumeroAP");
            }
        }
    }
}
