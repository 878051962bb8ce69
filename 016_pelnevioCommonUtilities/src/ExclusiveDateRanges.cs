/*
 * Tags date ranges with a data value and keeps one DateRanges per value. Every add first removes
 * the same dates from the ranges of all values, so adding moves those dates away from whichever
 * value held them before. The Ranges property flattens all values into pairs sorted by begin date,
 * and Contains, GetData, MinDate, MaxDate, IsEmpty and ToString rebuild that list each time they
 * are called. Every mutation ends with Changed, which raises notifications for Ranges and for the
 * date properties derived from it.
 */
using GalaSoft.MvvmLight;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Text;

namespace pelnevio.Common.Utilities
{

    public class ExclusiveDateRanges<TData> : ObservableObject, ITimelineItem
    {

        /// <summary>
        /// Created lazily through FullRanges; once a value gets an entry, the entry stays even
        /// after all its ranges are removed.
        /// </summary>
        private Dictionary<TData, DateRanges> _Ranges;

        public ExclusiveDateRanges() { }

        private Dictionary<TData, DateRanges> FullRanges
        {
            get
            {
                if (_Ranges == null)
                    _Ranges = new Dictionary<TData, DateRanges>();
                return _Ranges;
            }
        }

        /// <summary>
        /// Creates an empty DateRanges for a value not seen before, so adding never fails on a new
        /// key; a null key makes the dictionary throw.
        /// </summary>
        private DateRanges GetRange(TData data)
        {
            if (!FullRanges.ContainsKey(data))
                FullRanges[data] = new DateRanges();
            return FullRanges[data];
        }

        /// <summary>
        /// Builds a new list on every read: if value A has day 5–7 and value B has day 1–3, the
        /// result is [(B, day 1–3), (A, day 5–7)].
        /// </summary>
        public List<KeyValuePair<TData, DateRange>> Ranges
        {
            get
            {
                var ret = new List<KeyValuePair<TData, DateRange>>();
                foreach (var pair in FullRanges)
                    foreach (var r in pair.Value.Ranges)
                        ret.Add(new KeyValuePair<TData, DateRange>(pair.Key, r));
                return ret.OrderBy(r => r.Value.BeginDate).ToList();
            }
            // Merges the pairs into the existing content instead of replacing it; each pair goes
            // through AddRange, so a later pair takes overlapping dates away from an earlier one.
            set
            {
                foreach (var r in value)
                    AddRange(r.Value, r.Key);
                Changed();
            }
        }

        public bool Contains(DateTime d)
        {
            foreach (var pair in Ranges)
                if (pair.Value.Contains(d))
                    return true;
            return false;
        }

        /// <summary>
        /// Returns the value of the first range, in begin-date order, that contains d, or
        /// default(TData) when no range covers d.
        /// </summary>
        public TData GetData(DateTime d)
        {
            foreach (var pair in Ranges)
                if (pair.Value.Contains(d))
                    return pair.Key;
            return default(TData);
        }

        public void AddDate(DateTime d, TData data)
        {
            // Removing d from every value first keeps it under a single value; without this step
            // it would also stay under its old value.
            RemoveDate(d);
            GetRange(data).AddDate(d);
            Changed();
        }

        public void AddRange(DateTime d1, DateTime d2, TData data)
        {

            RemoveRange(d1, d2);
            GetRange(data).AddRange(d1, d2);
            Changed();
        }

        public void AddRange(DateRange r, TData data)
        {
            RemoveRange(r);
            GetRange(data).AddRange(r);
            Changed();

        }

        public void RemoveDate(DateTime d)
        {
            foreach (var r in FullRanges.Values)
            {
                r.RemoveDate(d);
            }
            Changed();
        }

        public void RemoveRange(DateTime d1, DateTime d2)
        {
            foreach (var r in FullRanges.Values)
                r.RemoveRange(d1, d2);
            Changed();
        }

        public void RemoveRange(DateRange r)
        {

            foreach (var se in FullRanges.Values)
                se.RemoveRange(r.BeginDate, r.EndDate);
            Changed();

        }

        public override string ToString()
        {
            var ret = new StringBuilder();
            foreach (var r in Ranges)
            {
                ret.AppendFormat("{0}: {1}", r.Value.ToString(), r.Key.ToString());
                ret.AppendLine();
            }

            return ret.ToString();
        }

        /// <summary>
        /// Also raises notifications for MinDate, MaxDate, BeginDate and EndDate, because they are
        /// computed from Ranges and have no fields of their own to raise them.
        /// </summary>
        void Changed()
        {
            RaisePropertyChanged("MaxDate");
            RaisePropertyChanged("MinDate");
            RaisePropertyChanged("EndDate");
            RaisePropertyChanged("BeginDate");
            RaisePropertyChanged("Ranges");
        }

        public DateTime MinDate
        {
            get
            {
                // Ranges is sorted by BeginDate, so the first entry has the earliest start; with
                // no ranges the result is DateTime.MinValue.
                return Ranges.Count > 0 ? Ranges.First().Value.BeginDate : DateTime.MinValue;
            }

        }

        public DateTime MaxDate
        {
            get
            {
                // Takes the end date of the range with the latest begin date; with no ranges the
                // result is DateTime.MinValue, which makes an empty instance count as outdated.
                return Ranges.Count > 0 ? Ranges.Last().Value.EndDate : DateTime.MinValue;
            }

        }

        public bool HasCurrentEntries { get { return !IsOutDated; } }



        public bool IsEmpty
        {
            get
            {
                return Ranges.Count == 0;
            }
        }

        public bool IsOutDated
        {
            get
            {
                // Compares against today at midnight: a MaxDate of yesterday gives a negative
                // result, so IsOutDated is true, while a MaxDate of today at 00:00 gives zero, so
                // it is false.
                return DateTime.Compare(MaxDate, DateTime.Now.Date) < 0;
            }
        }

        #region ITimelineItem members

        public DateTime BeginDate
        {
            get
            {
                return MinDate;
            }

            // Any value set here is ignored; the begin and end dates come only from the stored
            // ranges.
            set
            {
            }
        }

        public DateTime EndDate
        {
            get
            {
                return MaxDate;
            }
            set
            {
            }
        }
        #endregion

    }
}
