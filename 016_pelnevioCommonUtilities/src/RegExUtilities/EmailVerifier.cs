/*
 * Checks an e-mail address in two passes. First the domain after the first @ is mapped to ASCII
 * through IdnMapping inside a regex callback. Then the whole string is matched against one
 * pattern. Empty input, a regex timeout or a domain that IdnMapping rejects all give false.
 */
using System;
using System.Globalization;
using System.Text.RegularExpressions;

namespace pelnevio.Common.Utilities.RegExUtilities
{
    public static class EmailVerifier
    {
        /// <summary>
        /// The callback cannot return a failure, so it sets this flag; it is reset at the start of
        /// each call and read after the replace.
        /// </summary>
        private static bool invalid = false;

        public static bool IsValidEmail(string strIn)
        {
            invalid = false;
            if (string.IsNullOrEmpty(strIn))
            {
                return false;
            }

            // Use IdnMapping class to convert Unicode domain names.
            try
            {
                // The pattern after @ takes the rest of the string, so a Unicode domain reaches
                // the ASCII-only check in its punycode form; 200 ms timeout.
                strIn = Regex.Replace(strIn, "(@)(.+)$", DomainMapper, RegexOptions.None, TimeSpan.FromMilliseconds(200));
            }
            catch (RegexMatchTimeoutException)
            {
                return false;
            }
            if (invalid)
            {
                return false;
            }

            // Return true if strIn is in valid e-mail format.
            try
            {
                // Local part: a quoted string, or one starting and ending with a letter or digit
                // with no two dots in a row. Domain: bracketed four-part digits, or dotted labels
                // ending in a 2 to 24 character top label.
                return Regex.IsMatch(strIn,
@"^(?("")("".+?(?<!\\)""@)|(([0-9a-z]((\.(?!\.))|[-!#\$%&'\*\+/=\?\^`\{\}\|~\w])*)(?<=[0-9a-z])@))"
+ @"(?(\[)(\[(\d{1,3}\.){3}\d{1,3}\])|(([0-9a-z][-\w]*[0-9a-z]*\.)+[a-z0-9][\-a-z0-9]{0,22}[a-z0-9]))$", RegexOptions.IgnoreCase, TimeSpan.FromMilliseconds(250));
            }
            catch (RegexMatchTimeoutException)
            {
                return false;
            }
        }

        private static string DomainMapper(Match match)
        {
            // IdnMapping class with default property values.
            IdnMapping idn = new IdnMapping();

            // Group 1 is the @ and group 2 the domain; they are joined again so only the domain
            // changes.
            string domainName = match.Groups[2].Value;
            try
            {
                domainName = idn.GetAscii(domainName);
            }
            catch (ArgumentException)
            {
                invalid = true;
            }
            return match.Groups[1].Value + domainName;
        }
    }
}
