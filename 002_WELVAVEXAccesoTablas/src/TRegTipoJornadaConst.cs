/*
 * A value-and-description pair with a string Valor that is empty at creation. MsgError is set to
 * string.Empty.
 */
namespace WELVAVEX.AccesoTablas
{
    public class TRegTipoJornadaConst
    {
        public string Valor { get; set; }
        public string Descripcion { get; set; }
        public string MsgError { get; set; }

        public TRegTipoJornadaConst()
        {
            Valor = "";
            Descripcion = "";
            MsgError = string.Empty;
        }
    }
}
