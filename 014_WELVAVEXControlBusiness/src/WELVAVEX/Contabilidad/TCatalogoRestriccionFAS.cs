using WELVAVEX.AccesoTablas;
using WELVAVEX.Generales;

namespace WELVAVEX.Contabilidad
{
    /// <summary>Rows of CB_CatalogoRestriccionFAS, one TRegCatalogoRestriccionFAS each: accounts a user may not post to.</summary>
    public partial class TCatalogoRestriccionFAS : TTablaRegistros<TRegCatalogoRestriccionFAS>
    {
        public TCatalogoRestriccionFAS(Acceso_Generico pConexion) : base(pConexion, "CB_CatalogoRestriccionFAS", "Empresa", "Usuario_Id", "Rol_Id", "Cuenta") { }

        /// <summary>Restrictions of the user pUsuario_Id on the account pCuenta of the company.</summary>
        public bool ListarRestricciones(int pEmpresa, short pUsuario_Id, int pCuenta)
        {
            return Consultar("ListarRestricciones", smt =>
            {
                smt.Where(new TField("A", "Empresa"), OperadoresFiltros.Igual, new TValue(pEmpresa));
                smt.Where(new TField("A", "Usuario_Id"), OperadoresFiltros.Igual, new TValue(pUsuario_Id));
                smt.Where(new TField("A", "Cuenta"), OperadoresFiltros.Igual, new TValue(pCuenta));
            });
        }
    }
}
