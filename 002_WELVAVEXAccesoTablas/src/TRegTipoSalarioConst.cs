/*
 * A value-and-description pair whose int Valor starts at -1, so a new instance is told apart from
 * one holding 0.
 */
namespace WELVAVEX.AccesoTablas
{
    public class TRegTipoSalarioConst
    {
        public int Valor { get; set; }
        public string Descripcion { get; set; }
        public string MsgError { get; set; }

        public TRegTipoSalarioConst()
        {
            Valor = -1;
            Descripcion = "";
            MsgError = string.Empty;
        }

    }
}
