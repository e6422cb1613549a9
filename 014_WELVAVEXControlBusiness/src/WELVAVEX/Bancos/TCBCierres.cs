/*
 * Finds the latest closing date in CB_BancosCierres for the company and closing type given in
 * Cols, and writes that date back into Cols.fecha. It keeps the newest date among the rows the
 * query lists.
 */
using WELVAVEX.AccesoTablas;
using WELVAVEX.Generales;

namespace WELVAVEX.Bancos
{
    /// <summary>Rows of CB_BancosCierres, one TRegCierres each.</summary>
    public partial class TCBCierres : TTablaRegistros<TRegCierres>
    {
        public TCBCierres(Acceso_Generico pConexion) : base(pConexion, "CB_BancosCierres", "empresa", "fecha", "tipo") { }
    
        /// <summary>Leaves in Cols.fecha the latest closing date of Cols.tipo for Cols.empresa (1900-01-01 when none).</summary>
        public void ObtenerUltimaFechaCierre()
        {
            TRegCierres pedido = Cols;
            // This is the floor value. If the query fails or finds no rows for the pair,
            // Cols.fecha ends with this date.
            System.DateTime fecha = new System.DateTime(1900, 1, 1);
            if (Consultar("ObtenerUltimaFechaCierre", smt =>
            {
                smt.Where(new TField("A", "empresa"), OperadoresFiltros.Igual, new TValue(pedido.empresa));
                smt.Where(new TField("A", "tipo"), OperadoresFiltros.Igual, new TValue(pedido.tipo));
            }))
                foreach (TRegCierres cierre in ColsList)
                    if (cierre.fecha > fecha) fecha = cierre.fecha;
            pedido.fecha = fecha;
            // Puts the request record back as Cols, with the date it found, whatever Consultar
            // left in Cols.
            Cols = pedido;
        }
    }
}
