using System.Collections.Generic;
using WELVAVEX.AccesoTablas;
using WELVAVEX.Generales;

namespace WELVAVEX.ActivosFijos
{
    /// <summary>Rows of Sub_Tipos (the asset subtypes of a type), one TREG_SubTipoActivo each.</summary>
    public partial class TSubTipoActivo : TTablaRegistros<TREG_SubTipoActivo>
    {
        public TSubTipoActivo(Acceso_Generico pConexion) : base(pConexion, "Sub_Tipos", "id_empresa", "id_sub_tipo") { }

        /// <summary>The subtypes of the type Cols.id_tipo of Cols.id_empresa; empty when there are none.</summary>
        public List<TREG_SubTipoActivo> Lista_Web()
        {
            return Consultar("Lista_Web", smt =>
            {
                smt.Where(new TField("A", "id_empresa"), OperadoresFiltros.Igual, new TValue(Cols.id_empresa));
                smt.Where(new TField("A", "id_tipo"), OperadoresFiltros.Igual, new TValue(Cols.id_tipo));
            }) ? ColsList : new List<TREG_SubTipoActivo>();
        }
    }
}
