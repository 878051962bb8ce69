using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using pelnevio.Common.Logging;

using NLog;

namespace pelnevio.Common.Utilities
{
    /// <summary>
    /// Non-generic base so that every cache shares one logger.
    /// </summary>
    public abstract class ObservableCacheBase
    {
        #region "Exceptions"

        public class ObservableCacheException : Exception
        {
            public ObservableCacheException(Exception innerException)
                : base("Error while loading Cache Value", innerException)
            {
            }
        }

        #endregion

        protected static readonly LogService log = new LogService(LogManager.GetCurrentClassLogger());
    }

    /// <summary>
    /// Simple async cache, where the modell items are loaded asynchronously, but the access of
    /// the model items is synchronously
    /// </summary>
    /// <typeparam name="TKey"></typeparam>
    /// <typeparam name="TValue"></typeparam>
    public abstract class ObservableCacheBase<TKey, TValue> : ObservableCacheBase
    {

        /// <summary>
        /// The result of one load: either a value or the exception that failed it; IsLoaded is
        /// false only for the shared Unloaded entry.
        /// </summary>
        public class CacheEntry
        {
            private TValue _Value;

            private Exception _Exception;

            // Flag to indicate if this cache entry was set
            public readonly bool IsLoaded;
            private readonly static CacheEntry _Unloaded = new CacheEntry();

            // a preset entry for an entry that has not been loaded yet
            public static CacheEntry Unloaded
            {
                get
                {
                    return _Unloaded;
                }
            }

            private CacheEntry()
            {
                IsLoaded = false;
                IsLoaded = false;
            }

            /// <summary>
            /// A failed load still counts as loaded, so it is stored and not retried while the
            /// value store keeps it.
            /// </summary>
            public CacheEntry(Exception exception)
            {
                IsLoaded = false;
                IsLoaded = true;
                _Exception = exception;
            }

            public CacheEntry(TValue value)
            {
                IsLoaded = false;
                IsLoaded = true;
                _Value = value;
            }

            public TValue GetValue()
            {
                return _Value;
            }
        }

        /// <summary>
        /// Holds a key's load only while it runs; GetOrAdd makes concurrent callers for one key
        /// share a single task.
        /// </summary>
        private readonly ConcurrentDictionary<TKey, Task<CacheEntry>> _GetterTasks = new ConcurrentDictionary<TKey, Task<CacheEntry>>();
        private ConcurrentDictionary<TKey, CacheEntry> _ValueStore;
        protected bool _StoreValues = true;

        /// <summary>
        /// With storeValues false no finished results are kept, and every request after a load has
        /// completed starts a new load.
        /// </summary>
        public ObservableCacheBase(bool storeValues)
        {
            _StoreValues = storeValues;
            if (_StoreValues)
            {
                _ValueStore = new ConcurrentDictionary<TKey, CacheEntry>();
            }
        }

        /// <summary>
        /// <para>
        /// Override this function to produce the value synchronously. By default it is run on a
        /// background thread by _LoadValueAsync.
        /// </para>
        /// </summary>
        /// <param name="key"></param>
        /// <exception cref="NotImplementedException"></exception>
        /// <returns></returns>
        protected virtual TValue _LoadValue(TKey key)
        {
            throw new NotImplementedException("Override _LoadValue or _LoadValueAsync");
        }

        /// <summary>
        /// <para>
        /// override this if you can create an async function out of some code that will
        /// produce your Value to Store in this Cache when called.
        /// </para>
        /// <para>
        /// If there is a synchronous part to this, you could execute this using
        /// <code>Task.Factory.StartNew()</code> to delay on the background thread.
        /// </para>
        /// <para>
        /// This will actually run what is in <code>_LoadValue()</code> on the background thread.
        /// 
        /// </para>
        /// </summary>
        /// <param name="key"></param>
        /// <returns></returns>
        protected virtual Task<TValue> _LoadValueAsync(TKey key)
        {
            return Task.Factory.StartNew(() => _LoadValue(key));
        }

        public Task<CacheEntry> GetValueAsync(TKey key)
        {
            // The ContainsKey check and the indexer read are two separate steps; this relies on
            // entries never being removed from the store.
            if (_StoreValues && _ValueStore.ContainsKey(key))
            {
                return Task.FromResult<CacheEntry>(_ValueStore[key]);
            }
            else
            {
                Task<CacheEntry> task = _GetterTasks.GetOrAdd(key, StartLoading);
                // Removes exactly this task once it has finished, in case it was stored after its own load completed.
                task.ContinueWith(t => ((ICollection<KeyValuePair<TKey, Task<CacheEntry>>>)_GetterTasks).Remove(new KeyValuePair<TKey, Task<CacheEntry>>(key, t)));
                return task;
            }

        }

        public Task WhenAll()
        {
            // Covers only loads still running at the moment of the call; loads started later are
            // not awaited.
            return Task.WhenAll(_GetterTasks.Values);
        }

        private Task<CacheEntry> StartLoading(TKey key)
        {
            // Failures of the load become CacheEntry results, so the returned task itself
            // completes normally.
            return _LoadValueAsync(key).ContinueWith(arg => StoreLoadResult(arg, key));
        }

        private CacheEntry StoreLoadResult(Task<TValue> arg, TKey key)
        {
            CacheEntry cacheEntry = null;
            try
            {
                if (arg.IsCompleted)
                {
                    if (arg.IsFaulted)
                    {
                        cacheEntry = new CacheEntry(arg.Exception);
                    }
                    else
                    {
                        cacheEntry = new CacheEntry(arg.Result);
                    }
                }
                // An entry is stored only for a result that has completed; the "Invalid LoadTask
                // Status" entry is returned but never stored.
                if (cacheEntry is null)
                {
                    cacheEntry = new CacheEntry(new Exception("Invalid LoadTask Status"));
                }
                else if (_StoreValues)
                {
                    // TryAdd keeps the first stored entry for a key if one is already there.
                    _ValueStore.TryAdd(key, cacheEntry);
                }
            }
            catch (Exception ex)
            {
                log.Error(ex, "while creating Cache Result");
            }
            finally
            {
                // The task is removed after the result is stored, so a new request finds the
                // stored entry and does not start a second load.
                TryRemoveTask(key);
            }
            return cacheEntry;
        }

        private void TryRemoveTask(TKey key)
        {
            bool removed;
            try
            {
                Task<CacheEntry> task = null;
                removed = _GetterTasks.TryRemove(key, out task);
            }
            catch (Exception ex)
            {
                log.Warn(ex, "Task for key {0} could not be removed", () => new object[] { key.ToString() });
                removed = false;
            }
            if (!removed)
            {
                log.Warn("Task for key {0} could not be removed", () => new object[] { key.ToString() });
            }
        }
    }
}
