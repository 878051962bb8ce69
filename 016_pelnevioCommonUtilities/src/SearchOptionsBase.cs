/*
 * Shared search settings: the kind of search, stored with fixed numeric values, and whether to
 * search deeply.
 */
namespace pelnevio.Common.Utilities
{
    public abstract class SearchOptionsBase
    {
        public enum SearchTypes : int
        {
            DisplayName = 0,
            LocalSearch = 1,
            FullSearch = 2
        }
        /// <summary>
        /// Not set by this constructor, so it stays DisplayName (0) unless a subclass assigns it.
        /// </summary>
        public SearchTypes SearchType;

        public bool DeepSearch;

        protected SearchOptionsBase()
        {
            DeepSearch = false;
        }
    }
}
