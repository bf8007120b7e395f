/*
 * Declares GF, an empty class with only a parameterless constructor.
 */
namespace MIVERIX.Common
{
	public class GF
	{
		public GF()
		{
		}
	}
}
