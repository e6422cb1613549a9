using System.Collections.Generic;
using WELVAVEX.AccesoTablas;
using WELVAVEX.Generales;

namespace WELVAVEX.ActivosFijos
{
    /// <summary>Rows of Tipos (the asset types of a class), one TREG_TipoActivo each.</summary>
    public partial class TTipoActivo : TTablaRegistros<TREG_TipoActivo>
    {
        public TTipoActivo(Acceso_Generico pConexion) : base(pConexion, "Tipos", "Id_Empresa", "Id_Tipo") { }

        /// <summary>The types of the class Cols.Id_Clase of Cols.Id_Empresa; empty when there are none.</summary>
        public List<TREG_TipoActivo> Lista_Web()
        {
            return Consultar("Lista_Web", smt =>
            {
                smt.Where(new TField("A", "Id_Empresa"), OperadoresFiltros.Igual, new TValue(Cols.Id_Empresa));
                smt.Where(new TField("A", "Id_Clase"), OperadoresFiltros.Igual, new TValue(Cols.Id_Clase));
            }) ? ColsList : new List<TREG_TipoActivo>();
        }
    }
}
