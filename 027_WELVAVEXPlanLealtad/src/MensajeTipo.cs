/*
 * Lists four message kinds; Errores is used to report keyboard launch failures.
 */
namespace WELVAVEX.PlanLealtad
{
	public enum MensajeTipo
	{
		Errores,
		Warning,
		Information,
		Question
	}
}
