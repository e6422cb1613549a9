/*
 * A value-and-description pair with a string Valor that starts empty. MsgError starts as
 * string.Empty.
 */
namespace WELVAVEX.AccesoTablas
{
    public class TRegTipoHoraConst
    {
        public string Valor { get; set; }
        public string Descripcion { get; set; }
        public string MsgError { get; set; }

        public TRegTipoHoraConst()
        {
            Valor = "";
            Descripcion = "";
            MsgError = string.Empty;
        }
    }
}
