/*
 * Builds a tree of URI nodes from a root folder URI and passes every delete, move, insert and
 * rename on to an IUriProvider. Each FileTreeBase override sends only node URIs to the provider.
 * Any exception is logged as a warning and turned into a failure value: false, -1 or an empty
 * string. The tree hands Messenger.Default to its base, and the nodes register on that same
 * messenger for per-URI updates.
 */
using pelnevio.Common.Logging;
using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using GalaSoft.MvvmLight.Messaging;

namespace pelnevio.Common.Utilities.FileTree
{
    public class UriTree : FileTreeBase<UriNode, UriRootNode>
    {
        private static readonly LogService log = new LogService(NLog.LogManager.GetCurrentClassLogger());

        IUriProvider _UriHandler;

        public UriTree(Uri rootUri, IUriProvider uriHandler) : base(GalaSoft.MvvmLight.Messaging.Messenger.Default)
        {
            // The provider is stored before the root is created, because nodes reach it later
            // through UriProvider.
            _UriHandler = uriHandler;
            _Root = new UriRootNode(UriInfo.Folder(rootUri), this);
            // The provider object itself is the token, so only messages sent with this provider as
            // token reach the tree.
            Messenger.Register<IUriProvider.UriUpdatedMessage>(this, _UriHandler, OnUriChanged);
        }

        private void OnUriChanged(IUriProvider.UriUpdatedMessage obj)
        {
        }

        public IUriProvider UriProvider => _UriHandler;


        protected async override System.Threading.Tasks.Task<bool> _DeleteAsync(UriNode node)
        {
            try
            {
                return await UriProvider._DeleteUriAsync(node.Uri);
            }
            catch (Exception ex)
            {
                log.Warn(ex, "On Deleting Node");
                return false;
            }
        }

        protected async override Task<bool> _MoveNode(UriNode sourceNode, UriNode targetNode)
        {
            try
            {
                // UriHelper.MoveFile builds the destination URI from the source and target node
                // URIs.
                return await UriProvider._MoveUriAsync(sourceNode.Uri, UriHelper.MoveFile(sourceNode.Uri, targetNode.Uri));
            }
            catch (Exception ex)
            {
                log.Warn(ex, "On Moving Node");
                return false;
            }
        }

        protected override async Task<int> _InsertFiles(IEnumerable<string> pathlist, UriNode targetNode)
        {
            try
            {
                return await UriProvider._InsertFilesAsync(pathlist, targetNode.Uri);
            }
            catch (Exception ex)
            {
                log.Warn(ex, "On Inserting Files");
                // On failure the method returns -1 instead of the provider's result.
                return -1;
            }
        }

        protected override async Task<string> _RenameNode(UriNode targetNode, string newName)
        {
            try
            {
                return await UriProvider.RenameNodeAsync(targetNode.Uri, newName);
            }
            catch (Exception ex)
            {
                log.Warn(ex, "On Renaming Node");
                // On failure the method returns an empty string instead of a new name.
                return "";
            }
        }
    }
}
