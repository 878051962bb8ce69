/*
 * Adapts the untyped IFileTree operations to a tree whose nodes are all of type TNode. Each public
 * method casts its IFileNode arguments to TNode and forwards them to an abstract protected
 * counterpart that a subclass implements. The root is held as TRoot, which must itself be a TNode,
 * and is exposed as a plain IFileNode. The messenger is fixed at construction and only read
 * afterwards.
 */
using pelnevio.Common.Utilities.FileTree;
using System.Collections.Generic;
using System.Threading.Tasks;
using GalaSoft.MvvmLight;
using GalaSoft.MvvmLight.Messaging;

namespace pelnevio.Common.Utilities.FileTree
{
    public abstract class FileTreeBase<TNode, TRoot> : ObservableObject, IFileTree
        where TNode : IFileNode
        where TRoot : TNode
    {
        IMessenger _Messenger;
        protected TRoot _Root;
        public IMessenger Messenger => _Messenger;

        protected FileTreeBase(IMessenger messenger)
        {
            _Messenger = messenger;
        }

        public IFileNode Root { get { return _Root; } }
        public Task<bool> DeleteAsync(IFileNode node)
        {
            // The cast throws InvalidCastException when the node is not a TNode, before any
            // subclass code runs; the same holds for the other three forwarding methods.
            return _DeleteAsync((TNode)node);
        }
        public Task<bool> MoveNode(IFileNode sourceNode, IFileNode targetNode)
        {
            return _MoveNode((TNode)sourceNode, (TNode)targetNode);
        }
        public Task<int> InsertFiles(IEnumerable<string> pathlist, IFileNode targetNode)
        {
            return _InsertFiles(pathlist, (TNode)targetNode);
        }
        public Task<string> RenameNode(IFileNode targetNode, string newName)
        {
            return _RenameNode((TNode)targetNode, newName);
        }

        protected abstract Task<string> _RenameNode(TNode targetNode, string newName);
        protected abstract Task<bool> _DeleteAsync(TNode node);
        protected abstract Task<bool> _MoveNode(TNode sourceNode, TNode targetNode);
        protected abstract Task<int> _InsertFiles(IEnumerable<string> pathlist, TNode targetNode);
    }
}
