using System.IO.Ports;
using System.Windows.Forms;
using Microsoft.CSharp.RuntimeBinder;
using System.Runtime.CompilerServices;
namespace WELVAVEX.PlanLealtad
{
	public partial class TLealtad
	{
	}
}
