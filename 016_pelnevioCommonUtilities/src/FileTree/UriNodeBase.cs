/*
 * Represents one node of a URI-backed file tree. Each node holds its URI info, owning tree, parent
 * and node type, and listens on the tree's messenger for update messages for its own URI, so that
 * it can raise ContentChanged. Folder and root nodes fetch their children on demand from the
 * tree's URI provider and wrap them in a UriNodeCollection with this node as parent. Two nodes are
 * equal when UriHelper.UriComparer judges their URIs equal. UriRootNode derives from UriNode, has
 * no parent and has the Root type.
 */
using pelnevio.Common.Utilities.FileTree;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using System.IO;
using GalaSoft.MvvmLight;
using System.Xml.Serialization;

namespace pelnevio.Common.Utilities.FileTree
{
    public abstract class UriNodeBase : ObservableObject, IFileNode
    {
        private UriNodeBase _ParentNode;
        public UriNodeBase ParentNode => _ParentNode;

        private UriInfo _UriInfo;
        public Uri Uri => UriInfo.Uri;
        public UriInfo UriInfo => _UriInfo;

        private UriTree _Tree;

        public UriNodeBase(UriInfo uriInfo, UriTree tree, UriNodeBase parent, IFileNode.NodeTypes type)
        {
            _Name = "";
            _UriInfo = uriInfo;
            _Tree = tree;
            _NodeType = type;
            _ParentNode = parent;

            // The token is the node's absolute URI, so only update messages sent with that exact
            // token reach this node. Uri reads _UriInfo, so _UriInfo must be assigned before this
            // line.
            tree.Messenger.Register<IUriProvider.UriUpdatedMessage>(this, Uri.AbsoluteUri, OnUriUpdated);
        }

        private void OnUriUpdated(IUriProvider.UriUpdatedMessage obj)
        {
            if (this.ContentChanged != null)
                ContentChanged.Invoke(this, null);
        }

        public async Task<System.Collections.Generic.IEnumerable<IFileNode>> GetChildrenAsnyc()
        {
            // Nodes of any other type, such as files, get an empty sequence without the provider
            // being called.
            if (NodeType == IFileNode.NodeTypes.Folder || NodeType == IFileNode.NodeTypes.Root)
            {
                var children = await _Tree.UriProvider.GetContentAsync(Uri);
                return new UriNodeCollection(children, _Tree, this);
            }
            else
                return System.Linq.Enumerable.Empty<IFileNode>();
        }


        /// <summary>
        /// The entire content of the node has changed
        /// </summary>
        public event IFileNode.ContentChangedEventHandler ContentChanged;

        private string _Name;
        public string Name
        {
            get
            {
                // The name is worked out on first read and then cached. If the result is empty, it
                // is worked out again on the next read.
                if (Operators.CompareString(_Name, "", false) == 0)
                {
                    if (NodeType == IFileNode.NodeTypes.Folder)
                    {
                        // DirectoryInfo copes with a trailing slash. For "/data/My%20Docs/", the
                        // unescaped path is "/data/My Docs/" and the name is "My Docs".
                        var info = new DirectoryInfo(System.Uri.UnescapeDataString(Uri.AbsolutePath));
                        _Name = info.Name;
                    }
                    else
                        _Name = Path.GetFileName(System.Uri.UnescapeDataString(Uri.AbsolutePath));
                }
                return _Name;
            }
        }

        private IFileNode.NodeTypes _NodeType;
        public IFileNode.NodeTypes NodeType => _NodeType;

        public override bool Equals(object obj)
        {
            if (obj is IFileNode)
                return EqualsFileNode((IFileNode)obj);
            else
                return false;
        }
        public virtual bool EqualsFileNode(IFileNode other)
        {
            if (other == null)
                return false;
            else if (other is UriNodeBase)
                return UriHelper.UriComparer.Instance.Equals(((UriNodeBase)other).Uri, Uri);
            else
                return other.Equals(this);
        }

        // reveal the Equals object from the IEquatable Interface
        bool IEquatable<IFileNode>.Equals(IFileNode other)
        {
            return EqualsFileNode(other);
        }

    }
    public class UriRootNode : UriNode
    {
        public UriRootNode(UriInfo uriInfo, UriTree tree) : base(uriInfo, tree, null, IFileNode.NodeTypes.Root) { }
    }
}
