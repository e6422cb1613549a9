using System.Windows.Forms;
using Newtonsoft.Json.Linq;

namespace WELVAVEX.PlanLealtad
{
    public partial class TLealtad
    {
    }
}
