using WELVAVEX.AccesoTablas;
using WELVAVEX.Generales;

namespace WELVAVEX.RH
{
    /// <summary>Rows of RH_Cese, one TRegCese each.</summary>
    public partial class TCese : TTablaRegistros<TRegCese>
    {
        public TCese(Acceso_Generico pConexion) : base(pConexion, "RH_Cese", "Empresa", "Empleado", "Numero") { }

        /// <summary>The terminations that match the columns set in pParam (Empresa, Empleado, Numero, Tipo).</summary>
        public bool ConsultarDatosCese(ParamFilter pParam)
        {
            return Listar(pParam);
        }
    }
}
