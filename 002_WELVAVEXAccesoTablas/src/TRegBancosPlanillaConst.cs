/*
 * Holds one value-and-description pair tagged with a country, each text member starting empty so
 * none is null.
 */
namespace WELVAVEX.AccesoTablas
{
    public class TRegBancosPlanillaConst
    {
        public string Valor { get; set; }
        public string Descripcion { get; set; }
        public string pais { get; set; }
        public string MsgError { get; set; }
        public TRegBancosPlanillaConst()
        {
            Valor = "";
            Descripcion = "";
            pais = "";
            MsgError = string.Empty;
        }
    }
}
