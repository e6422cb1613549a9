/*
 * Supplies a private string constant that every part of this partial class can read.
 */
using System.Data.SqlClient;
using System.Windows.Forms;
using Newtonsoft.Json.Linq;
using FlexCell;
using Newtonsoft.Json;

namespace WELVAVEX.PlanLealtad
{
    public partial class TLealtad
    {
        private const string Valor_Llave_AES = "AES_KEY_PLACEHOLDER";
    }
}
