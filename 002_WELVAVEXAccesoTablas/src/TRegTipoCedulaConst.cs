/*
 * A value-and-description pair whose int Valor starts at -1 rather than 0, so a new instance
 * differs from one holding 0.
 */
namespace WELVAVEX.AccesoTablas
{
    public class TRegTipoCedulaConst
    {
        public int Valor { get; set; }
        public string Descripcion { get; set; }
        public string MsgError { get; set; }

        public TRegTipoCedulaConst()
        {
            Valor = -1;
            Descripcion = "";
            MsgError = string.Empty;
        }
    }
}
