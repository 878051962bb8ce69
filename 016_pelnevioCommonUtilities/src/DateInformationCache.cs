/*
 * Groups keyed data items into date buckets. DateToKeyDate truncates each incoming date to
 * Resolution, and the truncated date selects an observable list of wrappers. SetData inserts or
 * updates by key within a bucket and RemoveData deletes by key; both raise DateInfo and
 * DateInfoCount change notifications so bound views refresh. Readers use the DateInfo indexer or
 * get_DateInfoCount, which return an empty result for dates without a bucket, and the non-generic
 * interface members forward to the typed ones.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Runtime.CompilerServices;
using GalaSoft.MvvmLight;

namespace pelnevio.Common.Utilities
{
    

    public abstract class DateInformationCacheBase<TData, TKey> : ObservableObject, IDateInformationCache
        where TKey : IEquatable<TKey>
    {
        /// <summary>
        /// Created on the first SetData call; its keys are truncated dates, so every lookup also
        /// goes through DateToKeyDate.
        /// </summary>
        Dictionary<DateTime, ObservableCollection<DateInformationWrapper>> _DataCache;
        /// <summary>
        /// Changing this after data is stored leaves existing buckets under keys from the old
        /// resolution.
        /// </summary>
        public DateResolutions Resolution;



        /// <summary>
        /// Returns the live collection, so callers see later additions and removals.
        /// </summary>
        [IndexerName("DateInfo")]
        public IEnumerable<DateInformationWrapper> this[DateTime dateOfInterest]
        {
            get
            {
                if (_DataCache != null && _DataCache.ContainsKey(DateToKeyDate(dateOfInterest)))
                    return _DataCache[DateToKeyDate(dateOfInterest)];
                else
                    return Enumerable.Empty<DateInformationWrapper>();
            }
        }

        public int get_DateInfoCount(DateTime dateOfInterest)
        {
            if (_DataCache != null && _DataCache.ContainsKey(DateToKeyDate(dateOfInterest)))
                return _DataCache[DateToKeyDate(dateOfInterest)].Count();
            else
                return 0;
        }

        IEnumerable IDateInformationCache.this[DateTime dateOfInterest]
        {
            get
            {
                return this[dateOfInterest];
            }
        }

        int IDateInformationCache.get_DateInfoCount(DateTime dateOfInterest)
        {
            return get_DateInfoCount(dateOfInterest);

        }

        /// <summary>
        /// Returns false only when an entry with the same key already holds equal data; otherwise
        /// it updates or appends. Keys are unique within a bucket, not across the cache, so the
        /// same key in two buckets gives two entries.
        /// </summary>
        public bool SetData(DateTime sourceDate, TKey key, TData data)
        {
            if (_DataCache == null)
                _DataCache = new Dictionary<DateTime, ObservableCollection<DateInformationWrapper>>();
            if (!_DataCache.ContainsKey(DateToKeyDate(sourceDate)))
                _DataCache[DateToKeyDate(sourceDate)] = new ObservableCollection<DateInformationWrapper>();

            DateInformationWrapper d = _DataCache[DateToKeyDate(sourceDate)].FirstOrDefault(s => s.Key.Equals(key));

            if (d != null)
            {
                // Data is compared with the default equality comparer, so null values are handled.
                if (EqualityComparer<TData>.Default.Equals(d.Data, data)) return false;

                
                // An update leaves the count unchanged, so only DateInfo is raised.
                d.Data = data;
                RaisePropertyChanged("DateInfo");
                return true;
            }

            _DataCache[DateToKeyDate(sourceDate)].Add(new DateInformationWrapper(sourceDate, data, key));
            RaisePropertyChanged("DateInfo");
            RaisePropertyChanged("DateInfoCount");
            return true;

        }

        /// <summary>
        /// Returns true whenever an entry with the key was found; a bucket emptied this way stays
        /// in the dictionary and reports a count of 0.
        /// </summary>
        public bool RemoveData(DateTime sourceDate, TKey key)
        {
            if (_DataCache == null)
                return false;
            if (!_DataCache.ContainsKey(DateToKeyDate(sourceDate)))
                return false;

            DateInformationWrapper d = _DataCache[DateToKeyDate(sourceDate)].FirstOrDefault(s => s.Key.Equals(key));

            if (d != null)
            {
                if (_DataCache[DateToKeyDate(sourceDate)].Remove(d))
                {
                    RaisePropertyChanged("DateInfo");
                    RaisePropertyChanged("DateInfoCount");
                }
                
                return true;

            }

            return false;
        }

        /// <summary>
        /// Truncates to the start of the period; parts finer than a second, such as milliseconds,
        /// are dropped at every resolution except the default passthrough.
        /// </summary>
        public DateTime DateToKeyDate(DateTime sourceDate)
        {
            switch (Resolution)
            {
                case DateResolutions.Second:
                    return new DateTime(sourceDate.Year, sourceDate.Month, sourceDate.Day, sourceDate.Hour, sourceDate.Minute, sourceDate.Second);
                case DateResolutions.Minute:
                    return new DateTime(sourceDate.Year, sourceDate.Month, sourceDate.Day, sourceDate.Hour, sourceDate.Minute, 0);
                case DateResolutions.Hour:
                    return new DateTime(sourceDate.Year, sourceDate.Month, sourceDate.Day, sourceDate.Hour, 0, 0);
                case DateResolutions.Day:
                    return sourceDate.Date;
                case DateResolutions.Week:
                    // The week start comes from the StartOfWeek extension, with Monday as the
                    // first day.
                    return sourceDate.Date.StartOfWeek(DayOfWeek.Monday);
                case DateResolutions.Month:
                    return new DateTime(sourceDate.Year, sourceDate.Month, 1);
                // Example: month 8 gives ((8 - 1) / 3) * 3 + 1 = 7 through integer division.
                case DateResolutions.Quarter:
                    // Quarter maps to the first day of the quarter's first month.
                    return new DateTime(sourceDate.Year, ((sourceDate.Month - 1) / 3) * 3 + 1, 1);
                case DateResolutions.Year:
                    return new DateTime(sourceDate.Year, 1, 1);
                default:
                    return sourceDate;
            }

            return sourceDate;
        }

        

        /// <summary>
        /// SourceDate keeps the untruncated date. Equality is by Key alone, matching the key
        /// lookups in SetData and RemoveData.
        /// </summary>
        public class DateInformationWrapper : ObservableObject, IEquatable<DateInformationWrapper>
        {
            DateTime _SourceDate;
            public DateInformationWrapper(DateTime sourceDate, TData data, TKey key)
            {
                this.SourceDate = sourceDate;
                Data = data;
                Key = key;
            }

            public DateTime SourceDate { get => _SourceDate; set => _SourceDate = value; }

            TData _Data;
            /// <summary>
            /// MvvmLight's Set raises PropertyChanged only when the value actually changes.
            /// </summary>
            public TData Data { get => _Data; set { Set(()=>Data, ref _Data, value); } }

            TKey _Key;
            public TKey Key { get => _Key; set => _Key = value; }

            public bool Equals(DateInformationWrapper other)
            {
                return this.Key.Equals(other.Key);
               
            }
        }
    }

    /// <summary>
    /// Concrete cache with untyped data and string keys.
    /// </summary>
    public class DateInformationCache : DateInformationCacheBase<object, string>
    {
    }
}
