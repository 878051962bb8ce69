// Replaces Akavache.Sqlite3's SQLitePersistentBlobCache and SQLiteEncryptedBlobCache (the package
// is not served), as 017 constructs them: a disk cache at databaseFile. Here the entries are kept
// in that one file as JSON (key, expiration, Base64 data) and written after every change; the
// encrypted cache passes each entry's bytes through the IEncryptionProvider it is given.
using System;
using System.Collections.Generic;
using System.IO;
using System.Reactive;
using System.Reactive.Concurrency;
using System.Reactive.Linq;
using Newtonsoft.Json;

namespace Akavache.Sqlite3
{
    public class SQLitePersistentBlobCache : InMemoryBlobCache
    {
        private sealed class StoredEntry
        {
            public string Key { get; set; }
            public DateTimeOffset? Expires { get; set; }
            public string Data { get; set; }
        }

        private readonly string DatabaseFile;

        /// <summary>
        /// The scheduler is ignored in this stub, whereas Akavache runs the cache's work on it.
        /// </summary>
        public SQLitePersistentBlobCache(string databaseFile, IScheduler scheduler = null)
        {
            if (string.IsNullOrEmpty(databaseFile)) throw new ArgumentNullException(nameof(databaseFile));
            DatabaseFile = databaseFile;
            if (File.Exists(databaseFile))
            {
                var stored = JsonConvert.DeserializeObject<List<StoredEntry>>(File.ReadAllText(databaseFile)) ?? new List<StoredEntry>();
                foreach (var entry in stored)
                    Entries[entry.Key] = new Entry { Data = Convert.FromBase64String(entry.Data), Expires = entry.Expires };
            }
        }

        protected override void OnChanged()
        {
            var stored = new List<StoredEntry>();
            foreach (var pair in Entries)
                stored.Add(new StoredEntry { Key = pair.Key, Expires = pair.Value.Expires, Data = Convert.ToBase64String(pair.Value.Data) });
            var folder = Path.GetDirectoryName(Path.GetFullPath(DatabaseFile));
            if (!string.IsNullOrEmpty(folder)) Directory.CreateDirectory(folder);
            File.WriteAllText(DatabaseFile, JsonConvert.SerializeObject(stored));
        }

        public override IObservable<Unit> Flush()
        {
            lock (Gate)
            {
                OnChanged();
            }
            return Done;
        }
    }

    public class SQLiteEncryptedBlobCache : SQLitePersistentBlobCache
    {
        private readonly IEncryptionProvider _Encryption;

        public SQLiteEncryptedBlobCache(string databaseFile, IEncryptionProvider encryptionProvider = null, IScheduler scheduler = null)
            : base(databaseFile, scheduler)
        {
            // Akavache falls back to a registered provider and throws when none is found; here a
            // null provider leaves the bytes as given.
            _Encryption = encryptionProvider;
        }

        protected override byte[] Protect(byte[] data) => _Encryption == null ? data : _Encryption.EncryptBlock(data).Wait();
        protected override byte[] Unprotect(byte[] data) => _Encryption == null ? data : _Encryption.DecryptBlock(data).Wait();
    }
}
