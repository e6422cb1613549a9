/*
 * Gives access to the payables closings table. It finds the latest closing date for the company
 * and type in Cols and writes that date back into Cols.
 */
using WELVAVEX.AccesoTablas;
using WELVAVEX.Generales;

namespace WELVAVEX.CuentasPorPagar
{
    /// <summary>Rows of CXP_Cierres, one TRegCXPCierres each.</summary>
    public partial class TCXPCierres : TTablaRegistros<TRegCXPCierres>
    {
        public TCXPCierres(Acceso_Generico pConexion) : base(pConexion, "CXP_Cierres", "Empresa", "Fecha", "Tipo") { }
    
        /// <summary>Leaves in Cols.Fecha the latest closing date of Cols.Tipo for Cols.Empresa (1900-01-01 when none).</summary>
        public void ObtenerUltimaFechaCierre()
        {
            TRegCXPCierres pedido = Cols;
            // Stays at 1900-01-01 when the query fails or finds no rows, so the caller always gets
            // a date.
            System.DateTime fecha = new System.DateTime(1900, 1, 1);
            // The loop scans the rows Consultar leaves in ColsList and keeps the largest Fecha.
            if (Consultar("ObtenerUltimaFechaCierre", smt =>
            {
                smt.Where(new TField("A", "Empresa"), OperadoresFiltros.Igual, new TValue(pedido.Empresa));
                smt.Where(new TField("A", "Tipo"), OperadoresFiltros.Igual, new TValue(pedido.Tipo));
            }))
                foreach (TRegCXPCierres cierre in ColsList)
                    if (cierre.Fecha > fecha) fecha = cierre.Fecha;
            pedido.Fecha = fecha;
            Cols = pedido;
        }
    }
}
