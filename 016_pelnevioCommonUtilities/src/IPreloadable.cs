/*
 * Declares asynchronous preloading, optionally forced, that returns an integer.
 */
using System.Threading.Tasks;

namespace pelnevio.Common.Utilities
{
	public interface IPreloadable
	{
		Task<int> PreloadAsync(bool force = false);
	}
}
