using System.Collections.Generic;
using WELVAVEX.AccesoTablas;
using WELVAVEX.Generales;

namespace WELVAVEX.ActivosFijos
{
    /// <summary>Rows of Responsable (the employees responsible for assets), one TREG_Responsable each.</summary>
    public partial class TResponsable : TTablaRegistros<TREG_Responsable>
    {
        public TResponsable(Acceso_Generico pConexion) : base(pConexion, "Responsable", "Empresa", "Responsable_empleado") { }

        /// <summary>The responsible employees that match pParam (Empresa); empty when there are none.</summary>
        public List<TREG_Responsable> Lista_Web(ParamFilter pParam)
        {
            return Listar(pParam) ? ColsList : new List<TREG_Responsable>();
        }
    }
}
