// Replaces Akavache's IBlobCache, IObjectBlobCache, IEncryptionProvider, BlobCache.InMemory and
// the object mixins (InsertObject, GetOrFetchObject, GetOrCreateObject), as 017 calls them: the
// Akavache package is not served. Objects are stored as their JSON (Newtonsoft.Json) bytes, with
// an optional absolute expiration; an expired entry counts as missing.
using System;
using System.Collections.Generic;
using System.Reactive;
using System.Reactive.Linq;
using System.Reactive.Threading.Tasks;
using System.Text;
using System.Threading.Tasks;
using Newtonsoft.Json;

namespace Akavache
{
    public interface IBlobCache : IDisposable
    {
        IObservable<Unit> Insert(string key, byte[] data, DateTimeOffset? absoluteExpiration = null);
        /// <summary>Throws KeyNotFoundException (through the observable) when the key is missing or expired.</summary>
        IObservable<byte[]> Get(string key);
        IObservable<Unit> InvalidateAll();
        IObservable<Unit> Flush();
        IObservable<Unit> Vacuum();
        IObservable<Unit> Shutdown { get; }
    }

    public interface IObjectBlobCache : IBlobCache
    {
        IObservable<Unit> InsertObject<T>(string key, T value, DateTimeOffset? absoluteExpiration = null);
        IObservable<T> GetObject<T>(string key);
    }

    public interface IEncryptionProvider
    {
        IObservable<byte[]> EncryptBlock(byte[] block);
        IObservable<byte[]> DecryptBlock(byte[] block);
    }

    public static class BlobCache
    {
        /// <summary>A new cache held in memory only.</summary>
        public static IBlobCache InMemory() => new InMemoryBlobCache();
    }

    /// <summary>Cache entries in a dictionary; subclasses add persistence.</summary>
    public class InMemoryBlobCache : IObjectBlobCache
    {
        protected sealed class Entry
        {
            public byte[] Data { get; set; }
            public DateTimeOffset? Expires { get; set; }
        }

        protected readonly Dictionary<string, Entry> Entries = new Dictionary<string, Entry>();
        protected readonly object Gate = new object();
        private bool _Disposed;

        protected static IObservable<Unit> Done => Observable.Return(Unit.Default);

        protected void CheckNotDisposed()
        {
            // In this stub a call after Dispose throws here at once, unlike Akavache's in-memory
            // cache, which returns an observable that fails with ObjectDisposedException.
            if (_Disposed) throw new ObjectDisposedException(GetType().Name);
        }

        /// <summary>Called after every change; the disk caches write their file here.</summary>
        protected virtual void OnChanged() { }

        protected virtual byte[] Protect(byte[] data) => data;
        protected virtual byte[] Unprotect(byte[] data) => data;

        public IObservable<Unit> Insert(string key, byte[] data, DateTimeOffset? absoluteExpiration = null)
        {
            CheckNotDisposed();
            lock (Gate)
            {
                Entries[key] = new Entry { Data = Protect(data), Expires = absoluteExpiration };
                OnChanged();
            }
            return Done;
        }

        public IObservable<byte[]> Get(string key)
        {
            CheckNotDisposed();
            lock (Gate)
            {
                if (Entries.TryGetValue(key, out var entry))
                {
                    if (entry.Expires == null || entry.Expires > DateTimeOffset.Now)
                        return Observable.Return(Unprotect(entry.Data));
                    Entries.Remove(key);
                    OnChanged();
                }
            }
            return Observable.Throw<byte[]>(new KeyNotFoundException($"The given key '{key}' was not present in the cache."));
        }

        public IObservable<Unit> InvalidateAll()
        {
            CheckNotDisposed();
            lock (Gate)
            {
                Entries.Clear();
                OnChanged();
            }
            return Done;
        }

        public virtual IObservable<Unit> Flush() => Done;

        /// <summary>Drops the expired entries.</summary>
        public IObservable<Unit> Vacuum()
        {
            lock (Gate)
            {
                var now = DateTimeOffset.Now;
                var expired = new List<string>();
                foreach (var pair in Entries)
                    if (pair.Value.Expires != null && pair.Value.Expires <= now) expired.Add(pair.Key);
                foreach (var key in expired) Entries.Remove(key);
                if (expired.Count > 0) OnChanged();
            }
            return Done;
        }

        /// <summary>
        /// This stub gives an already finished observable that has nothing to do with Dispose,
        /// unlike Akavache, where Shutdown completes only once the cache has been disposed.
        /// </summary>
        public IObservable<Unit> Shutdown => Done;

        public IObservable<Unit> InsertObject<T>(string key, T value, DateTimeOffset? absoluteExpiration = null)
            => Insert(key, Encoding.UTF8.GetBytes(JsonConvert.SerializeObject(value)), absoluteExpiration);

        public IObservable<T> GetObject<T>(string key)
            => Get(key).Select(bytes => JsonConvert.DeserializeObject<T>(Encoding.UTF8.GetString(bytes)));

        public virtual void Dispose()
        {
            _Disposed = true;
        }
    }

    public static class JsonSerializationMixin
    {
        public static IObservable<Unit> InsertObject<T>(this IBlobCache cache, string key, T value, DateTimeOffset? absoluteExpiration = null)
            => cache.Insert(key, Encoding.UTF8.GetBytes(JsonConvert.SerializeObject(value)), absoluteExpiration);

        public static IObservable<T> GetObject<T>(this IBlobCache cache, string key)
            => cache.Get(key).Select(bytes => JsonConvert.DeserializeObject<T>(Encoding.UTF8.GetString(bytes)));

        /// <summary>
        /// The cached object, or else the fetched one, which is then stored with the expiration.
        /// </summary>
        public static IObservable<T> GetOrFetchObject<T>(this IBlobCache cache, string key, Func<IObservable<T>> fetchFunc, DateTimeOffset? absoluteExpiration = null)
        {
            return cache.GetObject<T>(key).Catch<T, KeyNotFoundException>(_ =>
                fetchFunc().SelectMany(value => cache.InsertObject(key, value, absoluteExpiration).Select(__ => value)));
        }

        public static IObservable<T> GetOrFetchObject<T>(this IBlobCache cache, string key, Func<Task<T>> fetchFunc, DateTimeOffset? absoluteExpiration = null)
            => cache.GetOrFetchObject(key, () => fetchFunc().ToObservable(), absoluteExpiration);

        /// <summary>The cached object, or else the created one, which is then stored.</summary>
        public static IObservable<T> GetOrCreateObject<T>(this IBlobCache cache, string key, Func<T> fetchFunc, DateTimeOffset? absoluteExpiration = null)
            => cache.GetOrFetchObject(key, () => Observable.Return(fetchFunc()), absoluteExpiration);
    }
}
