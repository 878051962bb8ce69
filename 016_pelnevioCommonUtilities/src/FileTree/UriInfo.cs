/*
 * Immutable description of one tree entry: its URI, whether it is a file or a folder, and an
 * optional payload. The static factories are the way to build one, since the constructors are not
 * public. The generic subclass stores a typed payload and returns it through the untyped Payload
 * property by overriding _GetPayLoad, while the plain class returns null.
 */
using System;

namespace pelnevio.Common.Utilities.FileTree
{
    public class UriInfo
    {
        public readonly Uri Uri;
        public readonly IFileNode.NodeTypes NodeType;

        protected UriInfo(IFileNode.NodeTypes type, Uri uri)
        {
            Uri = uri;
            NodeType = type;
        }

        public static UriInfo File(Uri uri)
        {
            return new UriInfo(IFileNode.NodeTypes.File, uri);
        }

        public static UriInfo Folder(Uri uri)
        {
            return new UriInfo(IFileNode.NodeTypes.Folder, uri);
        }

        public static UriInfo<T> File<T>(Uri uri, T payload)
        {
            return new UriInfo<T>(IFileNode.NodeTypes.File, uri, payload);
        }

        public static UriInfo<T> Folder<T>(Uri uri, T payload)
        {
            return new UriInfo<T>(IFileNode.NodeTypes.Folder, uri, payload);
        }

        public object Payload { get { return _GetPayLoad(); } }
        protected virtual object _GetPayLoad()
        {
            return null;
        }
    }

    public class UriInfo<T> : UriInfo
    {
        protected readonly T _Payload;

        protected internal UriInfo(IFileNode.NodeTypes type, Uri uri, T payload) : base(type, uri)
        {
            _Payload = payload;
        }

        protected override object _GetPayLoad()
        {
            return _Payload;
        }
    }
}
