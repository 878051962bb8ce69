/*
 * Concrete node for a real URI entry; it adds nothing and passes every argument to UriNodeBase.
 */
using pelnevio.Common.Utilities.FileTree;
using GalaSoft.MvvmLight.Messaging;

namespace pelnevio.Common.Utilities.FileTree
{
    public class UriNode : UriNodeBase
    {
        public UriNode(UriInfo uriInfo, UriTree tree, UriNodeBase parent, IFileNode.NodeTypes type) : base(uriInfo, tree, parent, type)
        {
            
        }
    }
}
