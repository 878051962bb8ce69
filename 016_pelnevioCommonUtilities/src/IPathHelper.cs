/*
 * Declares building a TPath from a chain of IPathProviders, either up to the root, over a number
 * of levels, or with a TRoot type argument, and taking a path's parent.
 */
using System.Runtime.CompilerServices;

namespace pelnevio.Common.Utilities
{
	public interface IPathHelper<TPath>
	{
		TPath GetPathToRoot(IPathProvider<TPath> source, bool includeRootNode = false, bool separate = false);

		TPath GetPathTo(IPathProvider<TPath> source, int levels = 0, bool separate = false);

		TPath GetPathTo<TRoot>(IPathProvider<TPath> source, int minSteps = 1, bool includeRootNode = false, bool separate = false);

		TPath Parent(TPath path, bool separate = false);

	}
}
