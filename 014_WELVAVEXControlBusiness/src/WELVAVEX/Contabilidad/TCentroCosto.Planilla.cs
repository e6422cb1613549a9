/*
 * Adds to TCentroCosto a bulk delete of every cost centre of one company, built as a TDelete on
 * the transaction's connection.
 */
using System;
using WELVAVEX.AccesoTablas;

namespace WELVAVEX.Contabilidad
{
    public partial class TCentroCosto
    {
        /// <summary>Deletes every cost centre of the company Cols.Empresa (a company being removed).</summary>
        public bool EliminarEmpresa()
        {
            try
            {
                TDelete smt = new TDelete(_Transaccion.Conexion);
                smt.Table = _Tabla;
                // Only Empresa is filtered, so all centres of the company go, whatever their ID.
                smt.Where(new TField("Empresa"), OperadoresFiltros.Igual, new TValue(Cols.Empresa));
                return smt.Execute() || Fallo(smt.MSG_Error, "EliminarEmpresa");
            }
            catch (Exception ex)
            {
                // A thrown exception is reported through Fallo, like a failed Execute.
                return Fallo(ex.Message, "EliminarEmpresa");
            }
        }
    }
}
