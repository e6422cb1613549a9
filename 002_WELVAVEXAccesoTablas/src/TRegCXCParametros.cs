/*
 * Holds one company's parameter set: login and password text, a branch id, a Utiliza_FE flag, a
 * URL, a CABYS type and MsgError. All start empty, zero or false.
 */
namespace WELVAVEX.AccesoTablas
{
    public class TRegCXCParametros
    {
        public int Empresa { get; set; } = 0;
        public string Usuario_Login_FE { get; set; } = "";
        public string Usuario_Password_FE { get; set; } = "";
        public int Suc_Id_FE { get; set; } = 0;
        public bool Utiliza_FE { get; set; } = false;
        public string URL_FE { get; set; } = "";
        public int Tipo_CABYS { get; set; } = 0;
        public string MsgError { get; set; } = "";
    }
}
