/*
 * Holds a user's search text, its options and the service to search. It matches candidate strings
 * against the text case-insensitively.
 */
namespace pelnevio.Common.Utilities
{
    public class SearchPattern
    {
        private string _UserProvidedSearchText;
        private SearchOptionsBase _SearchOptions;
        private ISearchService _Source;

        public SearchPattern()
        {
            UserProvidedSearchText = "";
        }

        public string UserProvidedSearchText
        {
            get
            {
                return _UserProvidedSearchText;
            }

            set
            {
                _UserProvidedSearchText = value;
            }
        }

        /// <summary>
        /// The getter falls back to a DefaultSearchOptions instance created on first read and kept.
        /// </summary>
        public SearchOptionsBase SearchOptions
        {
            get
            {
                if (_SearchOptions == null) { this._SearchOptions = new DefaultSearchOptions(); }
                return _SearchOptions;
            }

            set
            {
                _SearchOptions = value;
            }
        }

        public ISearchService Source
        {
            get
            {
                return _Source;
            }

            set
            {
                _Source = value;
            }
        }

        /// <summary>
        /// Both sides are lowercased, and only the user text is trimmed. User text "  Foo " matches
        /// "Seafood", and empty text matches every string.
        /// </summary>
        public bool MatchUserText(string stringToMatch)
        {
            return stringToMatch.ToLower().Contains(UserProvidedSearchText.ToLower().Trim());
        }
    }
}
