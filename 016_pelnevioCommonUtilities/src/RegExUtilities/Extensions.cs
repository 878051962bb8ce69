/*
 * An async form of Regex.Replace: each match is replaced, in order, by the awaited result of the
 * function.
 */
using System;
using System.Text;
using System.Text.RegularExpressions;
using System.Threading.Tasks;

namespace pelnevio.Common.Utilities.RegExUtilities
{
    public static class Extensions
    {
        public static async Task<string> ReplaceAsync(Regex regex, string input, Func<Match, Task<string>> replacementFn)
        {
            var sb = new StringBuilder();
            var lastMatchEnd = 0;
            foreach (Match match in regex.Matches(input))
            {
                // Copies the text between the previous match and this one; after the loop the tail
                // is copied, so input with no matches comes back whole.
                sb.Append(input, lastMatchEnd, match.Index - lastMatchEnd);

                // Each replacement is awaited before the next match, so they never run at once.
                sb.Append(await replacementFn(match).ConfigureAwait(false));
                lastMatchEnd = match.Index + match.Length;
            }

            sb.Append(input, lastMatchEnd, input.Length - lastMatchEnd);
            return sb.ToString();
        }
    }
}
