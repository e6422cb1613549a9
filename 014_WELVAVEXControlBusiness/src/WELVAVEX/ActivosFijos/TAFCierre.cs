using WELVAVEX.AccesoTablas;
using WELVAVEX.Generales;

namespace WELVAVEX.ActivosFijos
{
    /// <summary>Rows of AF_Cierre, one TRegAFCierre per company, year and month.</summary>
    public partial class TAFCierre : TTablaRegistros<TRegAFCierre>
    {
        public TAFCierre(Acceso_Generico pConexion) : base(pConexion, "AF_Cierre", "Empresa", "Ano", "Mes") { }
    
        /// <summary>Leaves in Cols.Fecha the first day of the latest month closed for Cols.Empresa (1900-01-01 when none).</summary>
        public void ObtenerUltimaFechaCierre()
        {
            TRegAFCierre pedido = Cols;
            System.DateTime fecha = new System.DateTime(1900, 1, 1);
            if (Consultar("ObtenerUltimaFechaCierre", smt => smt.Where(new TField("A", "Empresa"), OperadoresFiltros.Igual, new TValue(pedido.Empresa))))
                foreach (TRegAFCierre cierre in ColsList)
                    if (new System.DateTime(cierre.Ano, cierre.Mes, 1) > fecha) fecha = new System.DateTime(cierre.Ano, cierre.Mes, 1);
            pedido.Fecha = fecha;
            Cols = pedido;
        }
    }
}
