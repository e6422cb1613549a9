using System.Collections.Generic;
using WELVAVEX.AccesoTablas;
using WELVAVEX.Generales;

namespace WELVAVEX.ActivosFijos
{
    /// <summary>Rows of Empresas_Activos (the companies of fixed assets), one TRegEmpresasActivos each.</summary>
    public partial class TEmpresasActivos : TTablaRegistros<TRegEmpresasActivos>
    {
        public TEmpresasActivos(Acceso_Generico pConexion) : base(pConexion, "Empresas_Activos", "Id") { }

        /// <summary>The companies that match pParam (Id when set); empty when there are none.</summary>
        public List<TRegEmpresasActivos> Empresa_Lista(ParamFilter pParam)
        {
            return Listar(pParam) ? ColsList : new List<TRegEmpresasActivos>();
        }

        /// <summary>The company pEmpresa; when there is none, a record whose MsgError tells why.</summary>
        public TRegEmpresasActivos ListKey(int pEmpresa)
        {
            Cols.Id = pEmpresa;
            return ListKey() ? Cols : new TRegEmpresasActivos { Id = pEmpresa, MsgError = MsgError };
        }

        /// <summary>The company whose legal id is pCedula; when there is none, a record whose MsgError tells why.</summary>
        public TRegEmpresasActivos Consultar_X_Cedula(string pCedula)
        {
            return Consultar("Consultar_X_Cedula", smt => smt.Where(new TField("A", "Cedula_juridica"), OperadoresFiltros.Igual, new TValue(pCedula)))
                ? Cols : new TRegEmpresasActivos { Cedula_juridica = pCedula, MsgError = MsgError };
        }
    }
}
