/*
 * A value-and-description pair whose int Valor starts at -1, so 0 is not the value of a new
 * instance.
 */
namespace WELVAVEX.AccesoTablas
{
    public class TRegTipoPagoConst
    {
        public int Valor { get; set; }
        public string Descripcion { get; set; }
        public string MsgError { get; set; }

        public TRegTipoPagoConst()
        {
            Valor = -1;
            Descripcion = "";
            MsgError = string.Empty;
        }
    }
}
