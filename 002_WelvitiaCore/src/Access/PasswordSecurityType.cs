/*
 * Ranks password strength levels.
 */
namespace Welvitia.Core.Access
{
	public enum PasswordSecurityType
	{
		None = 0,

		/// <summary>
		/// Implicitly 1, so VeryHigh is 4.
		/// </summary>
		Low,

		Medium,

		High,

		VeryHigh
	}
}
