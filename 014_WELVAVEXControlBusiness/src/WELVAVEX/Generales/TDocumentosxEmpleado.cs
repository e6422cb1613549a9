using WELVAVEX.AccesoTablas;
using WELVAVEX.Generales;

namespace WELVAVEX.Generales
{
    /// <summary>Rows of RH_DocumentosxEmpleado, one TRegDocumentosxEmpleado each.</summary>
    public partial class TDocumentosxEmpleado : TTablaRegistros<TRegDocumentosxEmpleado>
    {
        public TDocumentosxEmpleado(Acceso_Generico pConexion) : base(pConexion, "RH_DocumentosxEmpleado", "Empresa", "Empleado", "IdTipoDocumento") { }
    }
}
