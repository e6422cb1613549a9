/*
 * A value-and-description pair whose int Valor starts at 0, unlike the -1 used by the other pairs
 * with an int Valor.
 */
namespace WELVAVEX.AccesoTablas
{
    public class TRegTipoSangreConst
    {
        public int Valor { get; set; }
        public string Descripcion { get; set; }
        public string MsgError { get; set; }

        public TRegTipoSangreConst()
        {
            Valor = 0;
            Descripcion = "";
            MsgError = string.Empty;
        }
    }
}
