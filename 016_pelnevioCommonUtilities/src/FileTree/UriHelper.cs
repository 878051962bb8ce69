/*
 * String-level helpers for tree URIs: placing a file name under a folder, cutting off or swapping
 * the last segment, and listing every ancestor. They work on AbsoluteUri and Segments, never on
 * the file system.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Microsoft.VisualBasic.CompilerServices;

namespace pelnevio.Common.Utilities.FileTree
{
    public class UriHelper
    {
        public UriHelper()
        {
        }
        public static Uri MoveFile(Uri sourceUri, Uri targetUri)
        {
            Uri uri = null;
            if (!(targetUri.AbsoluteUri.EndsWith("/")))
            {
                uri = new Uri(targetUri.AbsoluteUri + "/" + sourceUri.Segments.Last());
            }
            else
            {
                uri = new Uri(targetUri, sourceUri.Segments.Last());
            }
            return uri;
        }

        /// <summary>
        /// returns a uri with the last segment removed
        /// </summary>
        public static string GetParentUriString(Uri uri)
        {
            return uri.AbsoluteUri.Remove(uri.AbsoluteUri.Length - uri.Segments.Last().Length - 1);
        }

        public static Uri GetParentUri(Uri uri)
        {
            return new Uri(GetParentUriString(uri));
        }

        /// <summary>
        /// Returns the uri of a sibling: the last segment replaced by newName.
        /// </summary>
        public static Uri Rename(Uri uri, string newName)
        {
            // The name is escaped so that characters such as spaces or # stay part of the segment.
            return new Uri(GetParentUriString(uri) + "/" + Uri.EscapeDataString(newName));
        }
        public static List<Uri> PathsToRoot(Uri sourceUri)
        {
            var retval = new List<Uri>();
            var i = sourceUri.Segments.Length;
            for (int j = 2; j <= i; j++)
            {
                var ub = new UriBuilder(sourceUri.Scheme, sourceUri.Host);
                ub.Path = string.Join("", sourceUri.Segments.Take(j));
                retval.Add(ub.Uri);
            }
            return retval;
        }

        public static Uri RootUri(string hostName)
        {
            var ub = new UriBuilder("file", hostName);
            return ub.Uri;
        }

        public class UriComparer : IEqualityComparer<Uri>
        {
            static UriComparer _Instance;
            public UriComparer()
            {
            }

            public bool Equals(Uri x, Uri y)
            {
                // Compares the escaped absolute form ordinally, so case differences count and a
                // null argument throws.
                return string.CompareOrdinal(x.AbsoluteUri, y.AbsoluteUri) == 0;
            }

            public int GetHashCode(Uri obj)
            {
                return obj.AbsoluteUri.GetHashCode();
            }

            public static UriComparer Instance
            {
                get
                {
                    // Created on the first read and reused after that.
                    if (_Instance == null)
                    {
                        _Instance = new UriComparer();
                    }
                    return _Instance;
                }
            }
        }
    }
}
