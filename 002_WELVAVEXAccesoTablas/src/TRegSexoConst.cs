/*
 * A value-and-description pair whose string Valor starts empty. MsgError starts as string.Empty.
 */
namespace WELVAVEX.AccesoTablas
{
    public class TRegSexoConst
    {
        public string Valor { get; set; }
        public string Descripcion { get; set; }
        public string MsgError { get; set; }

        public TRegSexoConst()
        {
            Valor = "";
            Descripcion = "";
            MsgError = string.Empty;
        }
    }
}
