using System.Linq;
using WELVAVEX.AccesoTablas;
using WELVAVEX.Generales;

namespace WELVAVEX.Contabilidad
{
    /// <summary>
    /// Rows of Catalogo_Centro_Costo (the cost centres, as 024 and 026 read it), one
    /// TRegCentroCosto each. The *_CXCC queries read the centres an account is split by in
    /// CB_CatalogoXCentroCosto (its ID is the account, its Centro_Costo the centre's ID).
    /// </summary>
    public partial class TCentroCosto : TTablaRegistros<TRegCentroCosto>
    {
        public TCentroCosto(Acceso_Generico pConexion) : base(pConexion, "Catalogo_Centro_Costo", "Empresa", "ID") { }

        /// <summary>Loads the centre by company and code (Cols.Centro_Costo); with none, Cols is left empty (ID null).</summary>
        public bool ListKeyCentroCosto()
        {
            if (BuscarXCentroCostoStr(Cols.Empresa, Cols.Centro_Costo))
                return true;
            Cols = new TRegCentroCosto();
            return false;
        }

        public bool BuscarXCentroCostoStr(long pEmpresa, string pCentro_Costo)
        {
            return Consultar("BuscarXCentroCostoStr", smt =>
            {
                smt.Where(new TField("A", "Empresa"), OperadoresFiltros.Igual, new TValue(pEmpresa));
                smt.Where(new TField("A", "Centro_Costo"), OperadoresFiltros.Igual, new TValue(pCentro_Costo));
            });
        }

        /// <summary>Centres linked to accounts: of pEmpresa, of the account pCuenta when not 0, of the centre pCentro when not 0.</summary>
        bool CentrosPorCuenta(string pOrigen, long pEmpresa, int pCuenta, string pCentro)
        {
            bool hay = Consultar(pOrigen, smt =>
            {
                TJoin cuentas = new TJoin(TTipoJoin.Inner, "CB_CatalogoXCentroCosto", "X");
                cuentas.Where(new TField("X", "Empresa"), OperadoresFiltros.Igual, new TField("A", "Empresa"));
                cuentas.Where(new TField("X", "Centro_Costo"), OperadoresFiltros.Igual, new TField("A", "ID"));
                smt.From(cuentas);
                smt.Where(new TField("A", "Empresa"), OperadoresFiltros.Igual, new TValue(pEmpresa));
                if (pCuenta != 0)
                    smt.Where(new TField("X", "ID"), OperadoresFiltros.Igual, new TValue(pCuenta));
                if (pCentro != "0")
                    smt.Where(new TField("A", "ID"), OperadoresFiltros.Igual, new TValue(pCentro));
            });
            foreach (TRegCentroCosto centro in ColsList)
                centro.Cuenta = pCuenta;
            return hay;
        }

        /// <summary>Loads the centre Cols.ID as linked to the account Cols.Cuenta.</summary>
        public bool ListKey_CXCC()
        {
            return CentrosPorCuenta("ListKey_CXCC", Cols.Empresa, Cols.Cuenta, Cols.ID);
        }

        /// <summary>Centres of the account pParam.CtaContable of pParam.Empresa.</summary>
        public bool Listar_CXCC(ParamFilter pParam)
        {
            return CentrosPorCuenta("Listar_CXCC", pParam.Empresa, pParam.CtaContable, "0");
        }

        /// <summary>Centres of pParam.Empresa linked to any account, each once.</summary>
        public bool Listar_CXCCXE(ParamFilter pParam)
        {
            bool hay = CentrosPorCuenta("Listar_CXCCXE", pParam.Empresa, 0, "0");
            ColsList = ColsList.GroupBy(x => x.ID).Select(g => g.First()).ToList();
            return hay;
        }
    }
}
