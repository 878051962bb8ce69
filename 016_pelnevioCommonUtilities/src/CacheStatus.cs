namespace pelnevio.Common.Utilities
{
    using GalaSoft.MvvmLight;

    /// <summary>
    /// Counters for one cache with memory, disk and source tiers. Each lookup is expected to call
    /// Total, then Disk when memory misses, then Source when disk misses too, so Disk and Source
    /// never exceed Total.
    /// </summary>
    public class CacheStatus : ObservableObject
    {
        /// <summary>
        /// Increments are plain read-modify-write with no locking, so concurrent callers can lose
        /// counts.
        /// </summary>
        private long _TotalCalls;
        /// <summary>
        /// Gets how many calls have been made to the cache.
        /// </summary>
        public long TotalCalls => _TotalCalls;

        private long _DiskCalls;
        /// <summary>
        /// Gets how many calls were made to the disk cache.
        /// </summary>
        public long DiskCalls => _DiskCalls;

        private long _SourceCalls;
        /// <summary>
        /// Gets how many calls were made to the source from which items are cached.
        /// </summary>
        public long SourceCalls => _SourceCalls;

        /// <summary>
        /// Gets how many calls were successfully retrieved from cache.
        /// </summary>
        public long Hits => checked(TotalCalls - SourceCalls);

        /// <summary>
        /// Gets how many calls were successfully retrieved from memory cache.
        /// </summary>
        public long MemoryHits => checked(TotalCalls - DiskCalls);

        /// <summary>
        /// Increase amount of calls that were made to the disk cache.
        /// </summary>
        public void Disk()
        {
            _DiskCalls = checked(_DiskCalls + 1);
        }

        /// <summary>
        /// Increase amount of calls that were made to the source from which items are cached.
        /// </summary>
        public void Source()
        {
            _SourceCalls = checked(_SourceCalls + 1);
        }

        /// <summary>
        /// Increase total amount of cache calls.
        /// </summary>
        public void Total()
        {
            _TotalCalls = checked(_TotalCalls + 1);
        }

        /// <summary>
        /// Emits property changed notification to update.
        /// </summary>
        public void Update()
        {
            // The counters raise no notifications of their own; callers batch increments and call
            // this once so bindings on the "Update" name refresh.
            this.RaisePropertyChanged("Update");
        }

        /// <summary>
        /// Called to return human readable cache status.
        /// </summary>
        /// <returns>A string containing human readable cache status.</returns>
        public override string ToString()
        {
            // Order is total, disk, source; with 10 calls, 4 to disk and 1 to source this gives
            // "10 | 4 | 1", meaning 9 hits and 6 memory hits.
            return $"{TotalCalls} | {DiskCalls} | {SourceCalls}";
        }
    }
}
