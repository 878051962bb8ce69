/*
 * Declares a Matches method that returns a double for a search pattern.
 */
namespace pelnevio.Common.Utilities
{
	public interface IFindable
	{
		double Matches(SearchPattern pattern);
	}
}
