/*
 * Table access for the SAP dimensions table, keyed by company and dimension ID, through the
 * generic table base.
 */
using WELVAVEX.AccesoTablas;
using WELVAVEX.Generales;

namespace WELVAVEX.Contabilidad
{
    /// <summary>Rows of CB_SAPDimensiones, one TRegSAPDimensiones each.</summary>
    public partial class TSAPDimensiones : TTablaRegistros<TRegSAPDimensiones>
    {
        public TSAPDimensiones(Acceso_Generico pConexion) : base(pConexion, "CB_SAPDimensiones", "Empresa", "Dimension_ID") { }
    }
}
