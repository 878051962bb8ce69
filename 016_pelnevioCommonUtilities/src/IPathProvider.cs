/*
 * Lets an object yield its own path segment and its parent provider; TPath is covariant.
 */
namespace pelnevio.Common.Utilities
{
	public interface IPathProvider<out TPath>
	{
		TPath GetPathSegment();
		IPathProvider<TPath> PathParent();
	}
}
