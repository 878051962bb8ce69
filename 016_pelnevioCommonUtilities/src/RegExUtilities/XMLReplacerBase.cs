/*
 * Replaces self-closing tags of one name with text a subclass builds from their attributes, in
 * both sync and async form. Both paths share one regex and the same attribute extraction. If the
 * override throws, a warning is logged and the tag's original text is kept.
 */
using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using System.Text.RegularExpressions;
using pelnevio.Common.Logging;

namespace pelnevio.Common.Utilities.RegExUtilities
{
    public abstract class XMLReplacerBase
    {
        private static LogService log = new LogService(NLog.LogManager.GetCurrentClassLogger());
        private Regex _RegEx;

        /// <summary>
        /// Overrides return the replacement text; this default returns a placeholder.
        /// </summary>
        protected virtual string _ReplacementDelegate(Dictionary<string, string> attributes)
        {
            return "Replacer Not Implemented";
        }

        /// <summary>
        /// By default the sync override is reused and options are ignored.
        /// </summary>
        protected virtual Task<string> _ReplacementDelegateAsync(Dictionary<string, string> attributes, object options)
        {
            return Task.FromResult(_ReplacementDelegate(attributes));
        }

        public XMLReplacerBase(string tagName)
        {
            // Attribute names must start with an underscore or uppercase letter, as matching is
            // case-sensitive. For example <Img Src="a"/> matches but <Img src="a"/> does not match
            // at all. Values may use either quote kind, and each match has a 200 ms timeout.
            _RegEx = new Regex($"<{tagName}(\\s+([_A-Z][0-9a-zA-Z]*)\\s*=\\s*[\"'](.*?)[\"'])*\\s*/>", RegexOptions.Multiline, TimeSpan.FromMilliseconds(200));
        }

        public Task<string> ReplaceAsync(string originalXML, object options)
        {
            return Extensions.ReplaceAsync(_RegEx, originalXML, s => AttributeMapperAsync(s, options));
        }

        public string Replace(string originalXML)
        {
            return _RegEx.Replace(originalXML, AttributeMapper);
        }

        private Dictionary<string, string> GetMatchedAttributes(Match m)
        {
            var attributes = new Dictionary<string, string>();
            // Group 1 repeats once per attribute, and captures of groups 2 and 3 share its index,
            // giving name and value.
            for (var i = 0; i < m.Groups[1].Captures.Count; i++)
            {
                // A repeated name keeps its last value: <X A="1" A="2"/> yields A = "2".
                attributes[m.Groups[2].Captures[i].Value] = m.Groups[3].Captures[i].Value;
            }

            return attributes;
        }

        private string AttributeMapper(Match match)
        {
            try
            {
                return _ReplacementDelegate(GetMatchedAttributes(match));
            }
            catch (Exception ex)
            {
                log.Warn(ex, "Error in AttributeMapper");
                    // Returning the matched text leaves a failing tag unchanged in the output.
                    return match.Value;
            }
        }

        private async Task<string> AttributeMapperAsync(Match match, object options)
        {
            try
            {
                return await _ReplacementDelegateAsync(GetMatchedAttributes(match), options);
            }
            catch (Exception ex)
            {
                log.Warn(ex, "Error in AttributeMapper");
                return match.Value;
            }
        }
    }
}
