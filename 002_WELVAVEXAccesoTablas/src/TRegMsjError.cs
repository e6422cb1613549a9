/*
 * Holds three free-form text fields for a message, each starting as an empty string rather than
 * null.
 */
namespace WELVAVEX.AccesoTablas
{
   public class TRegMsjError
    {
        public string Campo1 { get; set; }
        public string Campo2 { get; set; }
        public string Campo3 { get; set; }
        public TRegMsjError()
        {
            Campo1 = string.Empty;
            Campo2 = string.Empty;
            Campo3 = string.Empty;
        }
    }
}
