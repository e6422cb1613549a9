using System.Collections.Generic;
using WELVAVEX.AccesoTablas;
using WELVAVEX.Generales;

namespace WELVAVEX.ActivosFijos
{
    /// <summary>Rows of pl_Areas (the areas, with no company key), one TREG_AreaActivo each.</summary>
    public partial class TAreaActivo : TTablaRegistros<TREG_AreaActivo>
    {
        public TAreaActivo(Acceso_Generico pConexion) : base(pConexion, "pl_Areas", "Id") { }

        /// <summary>The areas that match pParam (Id when set); empty when there are none.</summary>
        public List<TREG_AreaActivo> Area_Lista(ParamFilter pParam)
        {
            return Listar(pParam) ? ColsList : new List<TREG_AreaActivo>();
        }
    }
}
