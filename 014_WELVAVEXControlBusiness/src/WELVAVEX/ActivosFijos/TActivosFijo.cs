using WELVAVEX.AccesoTablas;
using WELVAVEX.Generales;

namespace WELVAVEX.ActivosFijos
{
    /// <summary>Rows of Activos (the fixed assets), one TREG_Contratos_Detalle each.</summary>
    public partial class TActivosFijo : TTablaRegistros<TREG_Contratos_Detalle>
    {
        public TActivosFijo(Acceso_Generico pConexion) : base(pConexion, "Activos", "id_empresa", "Num_Activo") { }

        /// <summary>Loads into Cols the asset of Cols.id_empresa whose text number is Cols.Num_Anterior.</summary>
        public bool ListKey_String()
        {
            return Consultar("ListKey_String", smt =>
            {
                smt.Where(new TField("A", "id_empresa"), OperadoresFiltros.Igual, new TValue(Cols.id_empresa));
                smt.Where(new TField("A", "Num_Anterior"), OperadoresFiltros.Igual, new TValue(Cols.Num_Anterior));
            });
        }
    }
}
