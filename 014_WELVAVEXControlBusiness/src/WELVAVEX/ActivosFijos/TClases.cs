using System.Collections.Generic;
using WELVAVEX.AccesoTablas;
using WELVAVEX.Generales;

namespace WELVAVEX.ActivosFijos
{
    /// <summary>Rows of Clases (the asset classes), one TREG_Clase each.</summary>
    public partial class TClases : TTablaRegistros<TREG_Clase>
    {
        public TClases(Acceso_Generico pConexion) : base(pConexion, "Clases", "id_empresa", "id_clase") { }

        /// <summary>The classes of pParam.Empresa; empty when there are none.</summary>
        public List<TREG_Clase> Lista_Web(ParamFilter pParam)
        {
            return Consultar("Lista_Web", smt => smt.Where(new TField("A", "id_empresa"), OperadoresFiltros.Igual, new TValue(pParam.Empresa)))
                ? ColsList : new List<TREG_Clase>();
        }
    }
}
