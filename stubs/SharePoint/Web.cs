// Replaces Microsoft.SharePoint.Client Web, ListCollection and List (SharePoint CSOM, not served):
// the members 014 calls. A list's root folder is the folder named by its title below the site.
using System.IO;

namespace Microsoft.SharePoint.Client
{
    public class Web : ClientObject
    {
        internal Web(ClientContext context, string serverRelativeUrl) : base(context)
        {
            ServerRelativeUrl = serverRelativeUrl;
            Lists = new ListCollection(context, this);
        }

        public string ServerRelativeUrl { get; }

        public ListCollection Lists { get; }

        public Folder GetFolderByServerRelativeUrl(string serverRelativeUrl) => new Folder(Context, serverRelativeUrl);

        public File GetFileByServerRelativeUrl(string serverRelativeUrl) => new File(Context, serverRelativeUrl);

        internal override void Refresh()
        {
            if (!Directory.Exists(Context.LocalPath(ServerRelativeUrl)))
                throw new ServerException($"The site {Context.Url} was not found.");
        }
    }

    public class ListCollection : ClientObject
    {
        private readonly Web _web;

        internal ListCollection(ClientContext context, Web web) : base(context) { _web = web; }

        public List GetByTitle(string title) => new List(Context, _web, title);

        internal override void Refresh() => _web.Refresh();
    }

    public class List : ClientObject
    {
        private readonly string _title;

        internal List(ClientContext context, Web web, string title) : base(context)
        {
            _title = title;
            RootFolder = new Folder(context, web.ServerRelativeUrl + "/" + title);
        }

        /// <summary>
        /// Only stored, and nothing here reads it. In CSOM it changes the list once List.Update and
        /// an executed query send it.
        /// </summary>
        public bool EnableFolderCreation { get; set; }

        public Folder RootFolder { get; }

        internal override void Refresh()
        {
            if (!Directory.Exists(Context.LocalPath(RootFolder.ServerRelativeUrl)))
                throw new ServerException($"List '{_title}' does not exist at site with URL '{Context.Url}'.");
        }
    }
}
