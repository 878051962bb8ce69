/*
 * Declares a cache keyed by TKey: TryGetDataAsync takes a loader delegate that maps a key to data,
 * plus explicit storing, initialization, shutdown, clearing and a Status.
 */
using System.Threading.Tasks;

namespace pelnevio.Common.Utilities
{
    public interface IOfflineCache<TKey>
    {
        delegate Task<TData> LoadDataDelegate<TData>(TKey key);

        Task<TData> TryGetDataAsync<TData>(TKey key, LoadDataDelegate<TData> loader);
        Task<bool> StoreDataAsync<TData>(TKey key, TData data);

        Task<bool> ShutdownAsync();
        Task ClearCache();
        Task<bool> InitializeAsync();
        CacheStatus Status { get; }
    }
}
