/*
 * Placeholder node shown while a folder's children are not loaded yet. It has no URI, tree or
 * parent, shows the text Loading... with Unknown type and no children, and equals nothing.
 */
using System.Collections.Generic;
using System.Linq;

namespace pelnevio.Common.Utilities.FileTree
{
    public class UnloadedUriNode : UriNodeBase
    {
        public UnloadedUriNode() : base(null, null, null, IFileNode.NodeTypes.Unknown)
        {
        }
        public string Name
        {
            get
            {
                return "Loading...";
            }
        }
        public IEnumerable<IFileNode> Children
        {
            get
            {
                return Enumerable.Empty<IFileNode>();
            }
        }

        public IFileNode.NodeTypes NodeType
        {
            get
            {
                return IFileNode.NodeTypes.Unknown;
            }
        }

        public bool EqualsOther(IFileNode other)
        {
            // Returning false keeps the placeholder from matching any real node.
            return false;
        }
    }
}
