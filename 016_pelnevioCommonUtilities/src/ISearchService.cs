/*
 * Declares a search service that can be reset and accepts registrations, and searchable objects
 * that start searches with a pattern and an optional token, get OnRegister, and raise
 * SearchCompleted.
 */
namespace pelnevio.Common.Utilities
{
    public interface ISearchService
    {
        void Reset();

        void Register(ISearchable searchable);
    }

    public interface ISearchable
    {
        delegate void SearchCompletedEventHandler(object sender, SearchCompletedEventArgs e);
        event SearchCompletedEventHandler SearchCompleted;

        void TriggerSearch(SearchPattern SearchOptions);
        void TriggerSearch(SearchPattern SearchOptions, string token);

        void OnRegister(ISearchService service);
    }

    public interface ISearchable<T> : ISearchable
    {
        new delegate void SearchCompletedEventHandler(object sender, SearchCompletedEventArgs<T> e);
        /// <summary>
        /// Declared with new, so it hides the base event rather than replacing it; an implementer
        /// must supply both SearchCompleted events.
        /// </summary>
        new event SearchCompletedEventHandler SearchCompleted; 
    }
}
