/*
 * Regex built from a wildcard pattern, matching the whole input.
 */
using System;
using System.Text.RegularExpressions;

namespace pelnevio.Common.Utilities
{
    public class Wildcard : Regex
    {
        public Wildcard(string pattern) : base(WildcardToRegex(pattern))
        {
        }

        public Wildcard(string pattern, RegexOptions options) : base(WildcardToRegex(pattern), options)
        {
        }

        public static string WildcardToRegex(string pattern)
        {
            // Escape first, then restore star and question mark as wildcards: a*.t?t becomes
            // ^a.*\.t.t$.
            return "^" + Escape(pattern).Replace("\\*", ".*").Replace("\\?", ".") + "$";
        }
    }
}
