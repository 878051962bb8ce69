/*
 * Search options set to a full search without deep search.
 */
namespace pelnevio.Common.Utilities
{
    public class DefaultSearchOptions : SearchOptionsBase
    {
        public DefaultSearchOptions()
        {
            SearchType = SearchTypes.FullSearch;
            DeepSearch = false;
        }
    }
}
