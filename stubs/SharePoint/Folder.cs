// Replaces Microsoft.SharePoint.Client Folder, File and their collections (SharePoint CSOM, not
// served): the members 014 calls, over folders and files of the local tree (see ClientContext).
// Collections must be loaded and the query executed before they are enumerated, as with CSOM.
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Linq;

namespace Microsoft.SharePoint.Client
{
    /// <summary>
    /// Only None and Overwrite. CSOM's MoveOperations has further flags, such as
    /// AllowBrokenThickets, which this enum lacks.
    /// </summary>
    public enum MoveOperations
    {
        None = 0,
        Overwrite = 1
    }

    public class FileCreationInformation
    {
        /// <summary>
        /// CSOM's FileCreationInformation can also take the content as a Content byte array. Here
        /// there is only ContentStream, and the queued upload in FileCollection.Add copies from it
        /// when ExecuteQuery runs.
        /// </summary>
        public Stream ContentStream { get; set; }
        public string Url { get; set; }
        public bool Overwrite { get; set; }
    }

    public class ClientResult<T>
    {
        public T Value { get; internal set; }
    }

    public abstract class ClientObjectCollection<T> : ClientObject, IEnumerable<T>
    {
        private List<T> _items;

        protected ClientObjectCollection(ClientContext context) : base(context) { }

        protected void SetItems(IEnumerable<T> items) => _items = items.ToList();

        public int Count => Items.Count;

        private List<T> Items => _items ?? throw new InvalidOperationException(
            "The collection has not been initialized. It has not been requested or the request has not been executed.");

        public IEnumerator<T> GetEnumerator() => Items.GetEnumerator();

        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }

    public class Folder : ClientObject
    {
        internal Folder(ClientContext context, string serverRelativeUrl) : base(context)
        {
            ServerRelativeUrl = serverRelativeUrl.TrimEnd('/');
            Folders = new FolderCollection(context, this);
            Files = new FileCollection(context, this);
        }

        public string ServerRelativeUrl { get; }

        public string Name => ServerRelativeUrl.Substring(ServerRelativeUrl.LastIndexOf('/') + 1);

        public FolderCollection Folders { get; }

        public FileCollection Files { get; }

        internal string LocalPath => Context.LocalPath(ServerRelativeUrl);

        internal override void Refresh()
        {
            if (!Directory.Exists(LocalPath))
                throw new ServerException($"File Not Found. ({ServerRelativeUrl})");
        }
    }

    public class FolderCollection : ClientObjectCollection<Folder>
    {
        private readonly Folder _parent;

        internal FolderCollection(ClientContext context, Folder parent) : base(context) { _parent = parent; }

        internal override void Refresh()
        {
            _parent.Refresh();
            SetItems(Directory.GetDirectories(_parent.LocalPath).OrderBy(d => d, StringComparer.Ordinal)
                .Select(d => new Folder(Context, _parent.ServerRelativeUrl + "/" + Path.GetFileName(d))));
        }
    }

    public class FileCollection : ClientObjectCollection<File>
    {
        private readonly Folder _parent;

        internal FileCollection(ClientContext context, Folder parent) : base(context) { _parent = parent; }

        /// <summary>Queues an upload of the content under the given name into this folder.</summary>
        public File Add(FileCreationInformation parameters)
        {
            var file = new File(Context, _parent.ServerRelativeUrl + "/" + parameters.Url);
            Context.Enqueue(() =>
            {
                _parent.Refresh();
                var path = file.LocalPath;
                if (System.IO.File.Exists(path) && !parameters.Overwrite)
                    throw new ServerException($"A file with the name {file.ServerRelativeUrl} already exists.");
                using (var target = System.IO.File.Create(path))
                    parameters.ContentStream.CopyTo(target);
            });
            return file;
        }

        internal override void Refresh()
        {
            _parent.Refresh();
            SetItems(Directory.GetFiles(_parent.LocalPath).OrderBy(f => f, StringComparer.Ordinal)
                .Select(f => new File(Context, _parent.ServerRelativeUrl + "/" + Path.GetFileName(f))));
        }
    }

    public class File : ClientObject
    {
        internal File(ClientContext context, string serverRelativeUrl) : base(context)
        {
            ServerRelativeUrl = serverRelativeUrl;
        }

        /// <summary>
        /// Worked out from the URL and readable at once, as is Name. In CSOM, both are server
        /// properties that throw until a query that loads them has been executed.
        /// </summary>
        public string ServerRelativeUrl { get; private set; }

        public string Name => ServerRelativeUrl.Substring(ServerRelativeUrl.LastIndexOf('/') + 1);

        internal string LocalPath => Context.LocalPath(ServerRelativeUrl);

        internal override void Refresh()
        {
            if (!System.IO.File.Exists(LocalPath))
                throw new ServerException($"File Not Found. ({ServerRelativeUrl})");
        }

        public void MoveTo(string newUrl, MoveOperations flags)
        {
            Context.Enqueue(() =>
            {
                Refresh();
                var target = Context.LocalPath(newUrl);
                if (!Directory.Exists(Path.GetDirectoryName(target)))
                    throw new ServerException($"File Not Found. ({newUrl})");
                if (System.IO.File.Exists(target))
                {
                    if ((flags & MoveOperations.Overwrite) == 0)
                        throw new ServerException($"A file with the name {newUrl} already exists.");
                    System.IO.File.Delete(target);
                }
                System.IO.File.Move(LocalPath, target);
                ServerRelativeUrl = newUrl;
            });
        }

        public void DeleteObject()
        {
            Context.Enqueue(() =>
            {
                Refresh();
                System.IO.File.Delete(LocalPath);
            });
        }

        public ClientResult<Stream> OpenBinaryStream()
        {
            var result = new ClientResult<Stream>();
            Context.Enqueue(() =>
            {
                Refresh();
                result.Value = new MemoryStream(System.IO.File.ReadAllBytes(LocalPath));
            });
            return result;
        }
    }
}
