/*
 * Builds paths by walking a chain of IPathProvider nodes up through PathParent until it reaches a
 * node whose parent is null, which counts as the root. The recursive builders join each parent
 * path to the child segment with _JoinPaths, which treats a null (default) side as absent and
 * otherwise calls the abstract JoinPaths. Parent goes the other way: it splits a path with
 * ParsePath and joins all but the last part. Separators come either from the separate flag, in
 * which case JoinPaths inserts them, or from automatic separation, in which case SingleSegment
 * prefixes them. Every public result passes through the Sanitize hook.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace pelnevio.Common.Utilities{
    public abstract class PathHelperBase<TPath> : IPathHelper<TPath>
    {
        public class PathExceededException : Exception
        { }

        public class SanityCheckFailedException : Exception
        { }

        protected TPath _Separator;
        protected bool _AutoSeparate;
        protected abstract TPath JoinPaths(TPath leftpath, TPath rightpath, bool separate);
        protected abstract List<TPath> ParsePath(TPath path);

        /// <summary>
        /// Example with StringPathHelper("/") and the chain r, a, b, starting from b with separate
        /// false. The segments come out as "/b" and "/a", the root gives null and is dropped, so
        /// the result is "/a/b". With includeRootNode the result is "r/a/b". With separate true the
        /// raw segments are joined with "/" inserted, which gives "a/b".
        /// </summary>
        private TPath _GetPathToRoot(IPathProvider<TPath> source, bool includeRootNode, bool separate)
        {
            if (!IsRoot(source))
            {
                return _JoinPaths(_GetPathToRoot(source.PathParent(), includeRootNode, separate), SingleSegment(source, separate), separate);
            }
            else
            {
                return (includeRootNode ? SingleSegment(source, separate) : default(TPath));
            }
        }

        /// <summary>
        /// Climbs exactly the given number of levels, and the top segment is taken raw, without a
        /// prefix. From b with levels 1 the result is "a/b". With levels 3 the root r is reached
        /// while one level is still left, so PathExceededException is thrown.
        /// </summary>
        private TPath _GetPathTo(IPathProvider<TPath> source, bool separate, int levels)
        {
            if (levels == 0)
            {
                return source.GetPathSegment();
            }
            else
            {
                if (IsRoot(source))
                {
                    throw new PathExceededException();
                }
                return _JoinPaths(_GetPathTo(source.PathParent(), separate, levels - 1), SingleSegment(source, separate), separate);
            }
        }

        /// <summary>
        /// Climbs until a node of type TRoot is reached after at least minSteps steps. That node is
        /// included raw only with includeRootNode. A matching node at the tree root stops the climb
        /// before the root check. Reaching the root without a match throws PathExceededException.
        /// </summary>
        private TPath _GetPathTo<TRoot>(IPathProvider<TPath> source, int minSteps, bool includeRootNode, bool separate)
        {
            if (source is TRoot && minSteps <= 0)
            {
                return (includeRootNode ? source.GetPathSegment() : default(TPath));
            }
            else
            {
                if (IsRoot(source))
                {
                    throw new PathExceededException();
                }
                return _JoinPaths(_GetPathTo<TRoot>(source.PathParent(), minSteps - 1, includeRootNode, separate), SingleSegment(source, separate), separate);
            }
        }

        public PathHelperBase(TPath separator)
        {
            _AutoSeparate = true;
            _Separator = separator;
        }

        public PathHelperBase()
        {
            _AutoSeparate = false;
        }

        /// <summary>
        /// A null side means "no path yet", so recursion that starts with a skipped root simply
        /// yields the other side.
        /// </summary>
        private TPath _JoinPaths(TPath leftpath, TPath rightpath, bool separate)
        {
            if (leftpath == null)
            {
                return rightpath;
            }
            else if (rightpath == null)
            {
                return leftpath;
            }
            else
            {
                return JoinPaths(leftpath, rightpath, separate);
            }
        }

        /// <summary>
        /// An empty sequence throws, and a single element is returned unchanged without going
        /// through JoinPaths.
        /// </summary>
        private TPath _JoinAll(IEnumerable<TPath> nodes, bool separate)
        {
            if ((nodes == null) | nodes.Count() == 0)
            {
                throw new ArgumentNullException("nodes may not be Empty");
            }
            else if (nodes.Count() == 1)
            {
                return nodes.First();
            }
            else
            {
                return _JoinPaths(nodes.First(), nodes.Skip(1), separate);
            }
        }

        /// <summary>
        /// Left fold: for ["a","b","c"] it joins "a" with "b", then that result with "c".
        /// </summary>
        private TPath _JoinPaths(TPath path, IEnumerable<TPath> remaining, bool separate)
        {
            if (remaining.Count() == 0)
            {
                return path;
            }
            else
            {
                return _JoinPaths(_JoinPaths(path, remaining.First(), separate), remaining.Skip(1), separate);
            }
        }

        /// <summary>
        /// A separator is used when the caller asks for one, or when the helper was built with a
        /// separator.
        /// </summary>
        private bool doSeparate(bool separate)
        {
            if (!separate)
            {
                return _AutoSeparate;
            }
            return true;
        }

        /// <summary>
        /// When separation is automatic, prefixes the separator to every segment except the root's,
        /// e.g. "/b" for a child node and "a" for the root.
        /// </summary>
        protected TPath SingleSegment(IPathProvider<TPath> source, bool separate)
        {
            if (!separate && doSeparate(separate) && !IsRoot(source))
            {
                return _JoinPaths(_Separator, source.GetPathSegment(), separate);
            }
            else
            {
                return source.GetPathSegment();
            }
        }

        protected virtual TPath Sanitize(TPath path)
        {
            return path;
        }

        protected bool IsRoot(IPathProvider<TPath> source)
        {
            return source.PathParent() == null;
        }

        public TPath GetPathToRoot(IPathProvider<TPath> source, bool includeRootNode = false, bool separate = false)
        {
            return Sanitize(_GetPathToRoot(source, includeRootNode, separate));
        }

        public TPath GetPathTo(IPathProvider<TPath> source, int levels=0, bool separate=false)
        {
            if (levels < 0)
            {
                throw new ArgumentException("levels must not be negative");
            }
            return Sanitize(_GetPathTo(source, separate, levels));
        }
        public TPath GetPathTo<TRoot>(IPathProvider<TPath> source, int minSteps=1, bool includeRootNode = false, bool separate=false)
        {
            return Sanitize(_GetPathTo<TRoot>(source, minSteps, includeRootNode, separate));
        }

        /// <summary>
        /// With separator "/": "a/b/c" splits into [a, b, c], drops c, and joins to "a/b". A
        /// leading separator keeps an empty first part, so "/a/b" gives "/a". A single-segment path
        /// leaves an empty list, and _JoinAll throws.
        /// </summary>
        public TPath Parent(TPath path, bool separate = false)
        {
            var pathlist = ParsePath(path);
            pathlist.RemoveAt(pathlist.Count - 1);
            return _JoinAll(pathlist, doSeparate(separate));
        }
    }


    /// <summary>
    /// Declares splitting a path into its first or last node plus the rest, returned as
    /// HeadAndTail. It adds no behaviour of its own to StringPathHelper.
    /// </summary>
    public abstract class ServicePathHelperBase : StringPathHelper
    {
        public class HeadAndTail
        {
            public string Head;
            public string Tail;
            public HeadAndTail() { }
        }
        public abstract HeadAndTail GetLastNode(string path);
        public abstract HeadAndTail GetFirstNode(string path);
    }

    public class StringPathHelper : PathHelperBase<string>
    {
        public StringPathHelper(string separator) : base(separator) { }
        public StringPathHelper() { }
        #region IPathHelper
        /// <summary>
        /// With separate true, "a" and "b" become "a/b" for separator "/". Otherwise they are
        /// concatenated as given, since automatic separators are already part of the segments.
        /// </summary>
        protected override string JoinPaths(string leftpath, string rightpath, bool separate)
        {
            if (separate)
            {
                return leftpath + _Separator + rightpath;
            }
            else
            {
                return leftpath + rightpath;
            }
        }

        /// <summary>
        /// Splits on each character of the separator, not on the whole string.
        /// </summary>
        protected override List<string> ParsePath(string path)
        {
            return path.Split(_Separator.ToCharArray()).ToList();
        }

        #endregion IPathHelper


    }
}
