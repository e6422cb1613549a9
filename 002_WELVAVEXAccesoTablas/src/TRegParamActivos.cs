/*
 * Pairs a company number with a URL string, starting at zero and empty.
 */
namespace WELVAVEX.AccesoTablas
{
    public class TRegParamActivos
    {
        public int Empresa { get; set; }
        public string URL { get; set; }

        public TRegParamActivos()
        {
            Empresa = 0;
            URL = "";
        }

    }
}
