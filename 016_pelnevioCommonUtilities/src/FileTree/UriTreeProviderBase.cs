/*
 * Template for URI providers: the public move, delete and insert methods call a subclass hook and,
 * when it succeeds, announce the affected folders as changed. Each change goes to UriUpdated
 * handlers and, if a messenger is set, through it with the URI string as token, so listeners can
 * subscribe to a single folder. The explicit IUriProvider hook members route back to the public
 * wrappers, so callers going through the interface trigger notifications too. Subclasses supply
 * listing, the three hooks and renaming.
 */
using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using GalaSoft.MvvmLight.Messaging;

namespace pelnevio.Common.Utilities.FileTree
{
    public abstract class UriTreeProviderBase : IUriProvider
    {
        public event IUriProvider.UriUpdatedEventHandler UriUpdated;

        IMessenger _Messenger;

        protected UriTreeProviderBase()
        {
        }

        public IMessenger Messenger { get { return _Messenger; } set { _Messenger = value; } }
        protected void RaiseUriChanged(Uri source)
        {
            // Event handlers run first, then the messenger; either of them may be absent.
            var args = new IUriProvider.UriUpdatedMessage(source);
            if (UriUpdated != null)
            {
                UriUpdated(this, args);
            }
            if (Messenger != null)
            {
                Messenger.Send(args, args.Uri.AbsoluteUri);
            }
        }

        public virtual Task InitAsync()
        {
            return Task.CompletedTask;
        }
        public virtual async Task<bool> MoveUriAsync(Uri sourceUri, Uri targetUri)
        {
            bool success = await _MoveUriAsync(sourceUri, targetUri);
            if (success)
            {
                // Both the old and the new parent folder changed, so each is notified; when they
                // are the same folder it is notified twice.
                RaiseUriChanged(UriHelper.GetParentUri(sourceUri));
                RaiseUriChanged(UriHelper.GetParentUri(targetUri));
            }
            return success;
        }

        Task<bool> IUriProvider._MoveUriAsync(Uri sourceUri, Uri targetUri)
        {
            return this.MoveUriAsync(sourceUri, targetUri);
        }

        public virtual async Task<bool> DeleteUriAsync(Uri targetUri)
        {
            bool success = await _DeleteUriAsync(targetUri);
            if (success)
            {
                RaiseUriChanged(UriHelper.GetParentUri(targetUri));
            }
            return success;
        }
        Task<bool> IUriProvider._DeleteUriAsync(Uri targetUri)
        {
            return this.DeleteUriAsync(targetUri);
        }

        public virtual async Task<int> InsertFilesAsync(IEnumerable<string> pathlist, Uri uri)
        {
            var success = await _InsertFilesAsync(pathlist, uri);
            // Only counts above zero notify; 0 and the -1 failure code do not.
            if (success > 0)
            {
                RaiseUriChanged(uri);
            }
            return success;
        }

        Task<int> IUriProvider._InsertFilesAsync(IEnumerable<string> pathlist, Uri uri)
        {
            return this.InsertFilesAsync(pathlist, uri);
        }

        public abstract Task<IEnumerable<UriInfo>> GetContentAsync(Uri parentUri);
        public abstract Task<bool> _MoveUriAsync(Uri sourceUri, Uri targetUri);
        public abstract Task<bool> _DeleteUriAsync(Uri targetUri);
        public abstract Task<int> _InsertFilesAsync(IEnumerable<string> pathlist, Uri uri);
        public abstract Task<string> RenameNodeAsync(Uri uri, string newName);
    }
}
