using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;

namespace pelnevio.Common.Utilities
{
    /// <summary>
    /// Represents a evaluation of a path in comparision to a given list path
    /// </summary>
    public class PathMatchGroup<T>
    {
        public Path<T> Prefix;
        public Path<T> Matched;
        public Path<T> Postfix;

        public PathMatchGroup()
        {
            Prefix = new Path<T>();
            Matched = new Path<T>();
            Postfix = new Path<T>();
        }

        /// <summary>
        /// Represents the matching types for the path comparison function in the PathMatchGroup class.
        /// </summary>
        public enum MatchTypes
        {
            /// <summary>
            /// Default: no match at all (Matched is an empty path)
            /// </summary>
            NoMatch,

            /// <summary>
            /// The end of the path matches (there is a prefix, but no postfix)
            /// </summary>
            EndMatches,

            /// <summary>
            /// The beginning of the path matches (there is a postfix, but no prefix)
            /// </summary>
            BeginningMatches,

            /// <summary>
            /// A part in the middle of the path matches (there is both a prefix and a postfix)
            /// </summary>
            MiddleMatches,

            /// <summary>
            /// All of the given path matches (there is neither a prefix nor a postfix)
            /// </summary>
            FullMatch
        }

        /// <summary>
        /// Derived only from which parts are empty. For example, prefix a, matched b.c, and no
        /// postfix gives EndMatches.
        /// </summary>
        public MatchTypes Match
        {
            get
            {
                MatchTypes compTypes;
                // An empty match counts as NoMatch whatever the prefix and postfix hold.
                if (Matched.Length == 0)
                    compTypes = MatchTypes.NoMatch;
                else if (Prefix.Length == 0)
                {
                    if (Postfix.Length == 0)
                        compTypes = MatchTypes.FullMatch;
                    else
                        compTypes = MatchTypes.BeginningMatches;
                }
                else if (Postfix.Length == 0)
                    compTypes = MatchTypes.EndMatches;
                else
                    compTypes = MatchTypes.MiddleMatches;
                return compTypes;
            }
        }
    }
}
