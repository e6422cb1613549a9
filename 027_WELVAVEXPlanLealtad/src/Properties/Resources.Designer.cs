using System.CodeDom.Compiler;
using System.ComponentModel;
using System.Diagnostics;
using System.Drawing;
using System.Runtime.CompilerServices;
using System.Globalization;
using System.Resources;
namespace WELVAVEX.PlanLealtad.Properties
{
	[CompilerGenerated, GeneratedCode("System.Resources.Tools.StronglyTypedResourceBuilder", "15.0.0.0"), DebuggerNonUserCode]
	internal class Resources
	{
		private static ResourceManager resourceMan;
		private static CultureInfo resourceCulture;
		internal Resources()
		{
		}
		[EditorBrowsable(EditorBrowsableState.Advanced)]
		internal static ResourceManager ResourceManager
		{
			get
			{
				if (Resources.resourceMan == null)
				{
					ResourceManager temp = new ResourceManager("WELVAVEX.PlanLealtad.Properties.Resources", typeof(Resources).Assembly);
					Resources.resourceMan = temp;
				}
				return Resources.resourceMan;
			}
		}
		[EditorBrowsable(EditorBrowsableState.Advanced)]
		internal static CultureInfo Culture
		{
			get
			{
				return Resources.resourceCulture;
			}
			set
			{
				Resources.resourceCulture = value;
			}
		}
		internal static Bitmap Banner_Encabezado_1000x56
		{
			get
			{
				object obj = Resources.ResourceManager.GetObject("Banner_Encabezado_1000x56", Resources.resourceCulture);
				return (Bitmap)obj;
			}
		}
		internal static Bitmap Boton_Buscar
		{
			get
			{
				object obj = Resources.ResourceManager.GetObject("Boton_Buscar", Resources.resourceCulture);
				return (Bitmap)obj;
			}
		}
		internal static Bitmap sinImagen
		{
			get
			{
				object obj = Resources.ResourceManager.GetObject("sinImagen", Resources.resourceCulture);
				return (Bitmap)obj;
			}
		}
	}
}
