// Replaces Microsoft.SharePoint.Client.ClientContext (SharePoint CSOM, not served): the members 014
// calls, over a local folder tree instead of SharePoint Online. As with CSOM, Load and the
// operations on files only queue work; ExecuteQuery runs the queue in order (a failure drops the
// rest, as a failed batch does). A server-relative URL /a/b of the site https://host/... is the
// folder <SharePointSettings.LocalRoot>/host/a/b; a site, list or folder exists when its folder does.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq.Expressions;
using System.Net;
using System.Threading.Tasks;

namespace Microsoft.SharePoint.Client
{
    /// <summary>Where the replacement keeps its sites: the environment variable SHAREPOINT_ROOT, else &lt;temp&gt;/sharepoint; may be set in code.</summary>
    public static class SharePointSettings
    {
        private static string _localRoot;

        public static string LocalRoot
        {
            get => _localRoot ?? Environment.GetEnvironmentVariable("SHAREPOINT_ROOT") ?? Path.Combine(Path.GetTempPath(), "sharepoint");
            set => _localRoot = value;
        }
    }

    public class ServerException : Exception
    {
        public ServerException(string message) : base(message) { }
    }

    public abstract class ClientObject
    {
        protected ClientObject(ClientContext context) { Context = context; }

        public ClientContext Context { get; }

        /// <summary>Reads the object's state from the folder tree (run by ExecuteQuery after Load).</summary>
        internal abstract void Refresh();
    }

    public class ClientContext : IDisposable
    {
        private List<Action> _pending = new List<Action>();
        private readonly object _lock = new object();

        public ClientContext(string webFullUrl) : this(new Uri(webFullUrl)) { }

        public ClientContext(Uri webFullUrl)
        {
            Url = webFullUrl.ToString();
            Host = webFullUrl.Host;
            Web = new Web(this, Uri.UnescapeDataString(webFullUrl.AbsolutePath).TrimEnd('/'));
        }

        public string Url { get; }
        internal string Host { get; }
        public ICredentials Credentials { get; set; }
        public Web Web { get; }

        public void Load<T>(T clientObject, params Expression<Func<T, object>>[] retrievals) where T : ClientObject
        {
            Enqueue(clientObject.Refresh);
        }

        internal void Enqueue(Action action)
        {
            lock (_lock) _pending.Add(action);
        }

        public void ExecuteQuery()
        {
            List<Action> batch;
            lock (_lock)
            {
                batch = _pending;
                _pending = new List<Action>();
            }
            if (Credentials == null)
                throw new WebException("The remote server returned an error: (403) Forbidden.");
            foreach (var action in batch) action();
        }

        public Task ExecuteQueryAsync() => Task.Run(() => ExecuteQuery());

        internal string LocalPath(string serverRelativeUrl)
        {
            var relative = Uri.UnescapeDataString(serverRelativeUrl).TrimStart('/').Replace('/', Path.DirectorySeparatorChar);
            return Path.Combine(SharePointSettings.LocalRoot, Host, relative);
        }

        public void Dispose()
        {
        }
    }

    public class SharePointOnlineCredentials : ICredentials
    {
        private readonly NetworkCredential _credential;

        public SharePointOnlineCredentials(string username, System.Security.SecureString password)
        {
            _credential = new NetworkCredential(username, password);
        }

        public NetworkCredential GetCredential(Uri uri, string authType) => _credential;
    }
}
