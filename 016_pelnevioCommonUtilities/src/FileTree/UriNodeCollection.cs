namespace pelnevio.Common.Utilities.FileTree
{
	/// <summary>
	/// Concrete collection type for URI tree nodes.
	/// </summary>
	public class UriNodeCollection : UriNodeCollectionBase
	{
	}
}
