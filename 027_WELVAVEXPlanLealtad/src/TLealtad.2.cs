using System.Windows.Forms;
using Newtonsoft.Json.Linq;

namespace WELVAVEX.PlanLealtad
{
    public partial class TLealtad
    {
        /// <summary>
        /// Changing this key leaves data already encrypted with it undecryptable.
        /// </summary>
        private const string Valor_Llave_AES = "PLACEHOLDER_AES_KEY_32_BYTES_XXX";
    }
}
