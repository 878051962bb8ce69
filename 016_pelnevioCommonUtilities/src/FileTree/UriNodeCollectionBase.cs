/*
 * List of child nodes with an IsLoaded flag that starts false and can be changed only by
 * subclasses through _IsLoaded.
 */
using System.Collections.Generic;

namespace pelnevio.Common.Utilities.FileTree
{
    public class UriNodeCollectionBase : List<UriNodeBase>
    {
        protected bool _IsLoaded = false;

        public UriNodeCollectionBase() : base()
        {
        }
        public UriNodeCollectionBase(IEnumerable<UriNodeBase> collection) : base(collection)
        {
        }

        public bool IsLoaded { get { return _IsLoaded; } }
    }
}
