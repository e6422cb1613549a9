/*
 * Lists the two result values a message can return: Ok and Cancel.
 */
namespace WELVAVEX.PlanLealtad
{
	public enum MensajeResult
	{
		Ok,
		Cancel
	}
}
