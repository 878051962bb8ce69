using System;
using System.Linq;

namespace pelnevio.Common.Utilities
{
    /// <summary>
    /// String helpers that callers across the program use as extension methods.
    /// </summary>
    public static class StringExtensions
    {
        /// <summary>
        /// Splits at the separator, trims each part and drops empty parts; toLower lower-cases
        /// them (e.g. for role lists). Nothing or "" gives no parts.
        /// </summary>
        public static string[] SplitAndTrim(this string s, string separator, bool toLower = false)
        {
            if (string.IsNullOrEmpty(s))
                return new string[0];
            return s.Split(new[] { separator }, StringSplitOptions.None)
                .Select(part => toLower ? part.Trim().ToLower() : part.Trim())
                .Where(part => part.Length > 0)
                .ToArray();
        }

        /// <summary>
        /// Whether s starts with prefix; ignoreCase compares without regard to case.
        /// </summary>
        public static bool HasPrefix(this string s, string prefix, bool ignoreCase = false)
        {
            if (s == null)
                return false;
            return s.StartsWith(prefix, ignoreCase ? StringComparison.OrdinalIgnoreCase : StringComparison.Ordinal);
        }

        /// <summary>
        /// True when s names no object: Nothing, "", or the empty Guid in any of its forms.
        /// </summary>
        public static bool MatchesEmptyGUID(this string s)
        {
            if (string.IsNullOrWhiteSpace(s))
                return true;
            return Guid.TryParse(s, out var g) && g == Guid.Empty;
        }
    }
}
