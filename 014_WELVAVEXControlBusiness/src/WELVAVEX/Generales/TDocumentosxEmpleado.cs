using WELVAVEX.AccesoTablas;
using WELVAVEX.Generales;

namespace WELVAVEX.Generales
{
    /// <summary>Rows of USP_Cnf_DocumentosxEmpleado, one TRegDocumentosxEmpleado each.</summary>
    public partial class TDocumentosxEmpleado : TTablaRegistros<TRegDocumentosxEmpleado>
    {
        public TDocumentosxEmpleado(Acceso_Generico pConexion) : base(pConexion, "USP_Cnf_DocumentosxEmpleado", "Empresa", "Empleado", "IdTipoDocumento", "Nombre") { }

        // NomCompleto and NombreTipoDoc of the record are read from other tables.
        static TDocumentosxEmpleado() { CamposTabla = new[] { "Empresa", "Empleado", "IdTipoDocumento", "Nombre", "Estado", "Descripcion", "FechaObtencion", "Ubicacion", "Fecha_Crea", "Usuario_Crea", "Fecha_Inactiva", "Usuario_Inactiva", "Motivo_Anula" }; }
    }
}
