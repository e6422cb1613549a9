using System;
using WELVAVEX.AccesoTablas;
using WELVAVEX.Generales;

namespace WELVAVEX.CuentasPorCobrar
{
    /// <summary>Rows of CXC_Cierres, one TRegCXCCierres each.</summary>
    public partial class TCXCCierres : TTablaRegistros<TRegCXCCierres>
    {
        public TCXCCierres(Acceso_Generico pConexion) : base(pConexion, "CXC_Cierres", "Empresa", "Fecha", "Tipo") { }

        /// <summary>Leaves in Cols.Fecha the latest closing date of Cols.Tipo for Cols.Empresa (1900-01-01 when none).</summary>
        public void ObtenerUltimaFechaCierre()
        {
            TRegCXCCierres pedido = Cols;
            pedido.Fecha = Ultima_Fecha_Cierre(pedido.Empresa, pedido.Tipo);
            Cols = pedido;
        }

        /// <summary>The latest closing date of pTipo for pEmpresa; 1900-01-01 when there is none.</summary>
        public DateTime Ultima_Fecha_Cierre(int pEmpresa, string pTipo)
        {
            DateTime fecha = new DateTime(1900, 1, 1);
            if (!Consultar("Ultima_Fecha_Cierre", smt =>
            {
                smt.Where(new TField("A", "Empresa"), OperadoresFiltros.Igual, new TValue(pEmpresa));
                smt.Where(new TField("A", "Tipo"), OperadoresFiltros.Igual, new TValue(pTipo));
            }))
                return fecha;
            foreach (TRegCXCCierres cierre in ColsList)
                if (cierre.Fecha > fecha) fecha = cierre.Fecha;
            return fecha;
        }
    }
}
