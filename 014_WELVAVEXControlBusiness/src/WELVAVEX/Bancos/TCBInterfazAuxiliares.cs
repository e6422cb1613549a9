using WELVAVEX.AccesoTablas;
using WELVAVEX.Generales;

namespace WELVAVEX.Bancos
{
    /// <summary>Rows of CB_BancosInterfazAuxiliares, one TRegCBInterfazAuxiliares each.</summary>
    public partial class TCBInterfazAuxiliares : TTablaRegistros<TRegCBInterfazAuxiliares>
    {
        public TCBInterfazAuxiliares(Acceso_Generico pConexion) : base(pConexion, "CB_BancosInterfazAuxiliares", "Empresa", "ID", "Cuenta", "Fecha") { }

        /// <summary>Saves the header of Cols under the next ID, left in Cols.ID for its detail lines.</summary>
        public override bool Guardar()
        {
            Cols.ID = GetNext_Identity(_Tabla, "ID");
            return base.Guardar();
        }
    }
}
