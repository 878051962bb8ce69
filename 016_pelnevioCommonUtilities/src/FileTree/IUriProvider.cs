/*
 * Declares an asynchronous provider of URI-addressed content: initialization, listing the children
 * of a parent URI, moving, deleting, inserting files from a path list, and renaming a node.
 */
using System;
using System.Collections.Generic;
using System.Threading.Tasks;

namespace pelnevio.Common.Utilities.FileTree
{
	public interface IUriProvider
	{
		Task InitAsync();

		Task<IEnumerable<UriInfo>> GetContentAsync(Uri parentUri);
		
		Task<bool> _MoveUriAsync(Uri sourceUri, Uri targetUri);
		Task<bool> _DeleteUriAsync(Uri targetUri);

		Task<int> _InsertFilesAsync(IEnumerable<string> pathlist, Uri uri);

		Task<string> RenameNodeAsync(Uri uri, string newName);

		event UriUpdatedEventHandler UriUpdated;
		delegate void UriUpdatedEventHandler(object sender, UriUpdatedMessage message);

		public class UriUpdatedMessage : EventArgs
		{
			/// <summary>
			/// Readonly, so a message's URI is fixed once it is constructed.
			/// </summary>
			public readonly Uri Uri;

			public UriUpdatedMessage(Uri uri)
			{
				Uri = uri;
			}
		}
	}
}
