using WELVAVEX.AccesoTablas;
using WELVAVEX.Generales;

namespace WELVAVEX.Bancos
{
    /// <summary>Rows of CB_BancosDepositos, one TRegCBDeposito each.</summary>
    public partial class TCBDepositos : TTablaRegistros<TRegCBDeposito>
    {
        public TCBDepositos(Acceso_Generico pConexion) : base(pConexion, "CB_BancosDepositos", "ID", "Empresa", "Cuenta", "Numero") { }

        /// <summary>Saves the deposit of Cols under the next ID, left in Cols.ID.</summary>
        public bool InsertarDeposito()
        {
            Cols.ID = GetNext_Identity(_Tabla, "ID");
            return Guardar();
        }
    }
}
