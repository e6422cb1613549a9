/*
 * Names six file-load kinds, numbered 0 to 5 in declaration order.
 */
namespace WELVAVEX.Planillas
{
	#region Headers


	#endregion

	public enum TipoCargaArchivo
	{
		Autogestion,
		AccionesPersonal,
		EmbargoYPensiones,
		DocumentosXEmpleado,
		Boletin,
		ImagenParam
	}

}
