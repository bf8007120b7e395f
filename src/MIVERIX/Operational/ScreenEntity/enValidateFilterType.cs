/*
 * Numbered kinds of filter: exact match, prefix, or substring.
 */
namespace MIVERIX.Operational.ScreenEntity
{
	public enum enValidateFilterType
	{
		Match = 1,
		StartsWith = 2,
		Contains = 3
	}
}
