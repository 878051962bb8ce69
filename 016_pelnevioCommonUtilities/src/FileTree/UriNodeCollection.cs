namespace pelnevio.Common.Utilities.FileTree
{
	/// <summary>
	/// Concrete collection type for URI tree nodes.
	/// </summary>
	public class UriNodeCollection : UriNodeCollectionBase
	{
		public UriNodeCollection()
		{
		}

		/// <summary>
		/// One node per entry, children of parent; the collection counts as loaded.
		/// </summary>
		public UriNodeCollection(System.Collections.Generic.IEnumerable<UriInfo> infos, UriTree tree, UriNodeBase parent)
		{
			foreach (var info in infos)
				Add(new UriNode(info, tree, parent, info.NodeType));
			_IsLoaded = true;
		}
	}
}
