using WELVAVEX.AccesoTablas;
using WELVAVEX.Generales;

namespace WELVAVEX.Bancos
{
    /// <summary>Rows of CB_BancosCuentas, one TRegCBCuentas each.</summary>
    public partial class TCBCuentas : TTablaRegistros<TRegCBCuentas>
    {
        public TCBCuentas(Acceso_Generico pConexion) : base(pConexion, "CB_BancosCuentas", "Empresa", "ID") { }

        /// <summary>Lists into ColsList the accounts of Cols.Empresa in the currency Cols.Moneda.</summary>
        public bool ListKeyMon()
        {
            return Consultar("ListKeyMon", smt =>
            {
                smt.Where(new TField("A", "Empresa"), OperadoresFiltros.Igual, new TValue(Cols.Empresa));
                smt.Where(new TField("A", "Moneda"), OperadoresFiltros.Igual, new TValue(Cols.Moneda));
            });
        }
    }
}
