/*
 * Search options that carry a raw options string and leave SearchType at its default.
 */
namespace pelnevio.Common.Utilities
{
    public class StringSearchOptions : SearchOptionsBase
    {
        public string OptionsString;

        public StringSearchOptions(string optionsString)
        {
            OptionsString = optionsString;
        }
    }
}
