using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;


namespace pelnevio.Common.Utilities
{
    /// <summary>
    /// A DateRange holds a begin date and an end date
    /// </summary>
    public class DateRange : IEquatable<DateRange>, ITimelineItem
    {
        private DateTime _StartDate;
        private DateTime _EndDate;

        public DateRange()
        {
            // A new range covers every possible date until its bounds are set.
            _StartDate = DateTime.MinValue;
            _EndDate = DateTime.MaxValue;
        }

        public DateTime BeginDate
        {
            get
            {
                return _StartDate;
            }
            set
            {
                // Bounds keep only the date part, so every comparison in this class works on whole
                // days.
                _StartDate = value.Date;
            }
        }
        public DateTime EndDate
        {
            get
            {
                return _EndDate;
            }
            set
            {
                _EndDate = value.Date;
            }
        }

        /// <summary>
        /// All the dates within this daterange
        /// </summary>
        public IEnumerable<DateTime> GetDates()
        {
            return BeginDate.EnumerateDays(EndDate);
        }

        /// <summary>
        /// The count of days between the begin and the end of this daterange
        /// </summary>
        public int Count()
        {
            // This is the difference in days, not the number of days covered: a range from the 1st
            // to the 3rd gives 2, and a one-day range gives 0.
            return EndDate.Subtract(BeginDate).Days;
        }

        /// <summary>
        /// Returns an array of DateTimes from first to last
        /// </summary>
        public static DateTime[] GetDates(DateTime first, DateTime last)
        {
            var tmp = new DateRange();
            tmp.BeginDate = first;
            tmp.EndDate = last;
            return tmp.GetDates().ToArray();
        }

        /// <summary>
        /// Given a parameter value, one or more daterange constructions are returned that exclude the parameter value
        /// </summary>
        /// <param name="d"></param>
        /// <returns></returns>
        public IEnumerable<DateRange> Remove(DateTime d)
        {
            // return array variable that will become all returned date ranges
            IEnumerable<DateRange> retVal;
            // parameter value is not contained in current date range
            if (!Contains(d))
            {
                // return the current daterange as a array
                retVal = new DateRange[] { this };
            }
            // current daterange consists of the parameter value only
            else if (BeginDate == EndDate)
            {
                // return empty array
                retVal = new DateRange[] { };
            }
            // parameter value is contained in current daterange at its beginning
            else if (d.Date == BeginDate.Date)
            {
                // create a daterange beginning at the next day after the initial day of the current
                // and push it to the return array
                retVal = new DateRange[]
                {
                    new DateRange { BeginDate = BeginDate.AddDays(1) , EndDate = EndDate }
                };
            }
            // parameter value is contained in current daterange at its end
            else if (d.Date == EndDate.Date)
            {
                // Inclusive bounds mean removing the last day just moves the end back by one day.
                retVal = new DateRange[] { new DateRange { BeginDate = BeginDate, EndDate = EndDate.AddDays(-1) } };
            }
            // parameter value is contained in current daterange and is not at its beginning or end
            // create a daterange beginning at the initial day of the current
            // ending at the last day before the the parameter value
            // return that plus a daterange beginning at the next day after the parameter value
            else
            {
                // Removing an inner day splits the range in two: removing the 5th from the 1st to
                // 10th gives the 1st to 4th and the 6th to 10th.
                retVal = new DateRange[]
                {
                    new DateRange { BeginDate = BeginDate , EndDate = d.AddDays(-1) },
                    new DateRange { BeginDate = d.AddDays(1), EndDate = EndDate }
                };
            }
            return retVal;
        }

        #region IEquatable<DateRange> Members

        public bool Equals(DateRange other)
        {
            // Throws when other is null.
            return (other.BeginDate.Date == BeginDate.Date && other.EndDate.Date == EndDate.Date);
        }

        #endregion

        /// <summary>
        /// This function tries to merge a daterange into its own range. If not possible
        /// it returns an integer value determining where the supplied range is relative to
        /// this daterange.
        /// </summary>
        public int TryMergeRange(DateRange otherRange)
        {
            // truthly, if current daterange ends NOT even a day before the other daterange begins
            if (otherRange.BeginDate > EndDate)
            {
                // AND if the other range does not imediately follow the current daterange
                if (otherRange.BeginDate != EndDate.AddDays(1))
                {
                    return 1;
                }
                else
                {
                    // An adjacent following range is joined: the 1st to 5th merged with the 6th to
                    // 9th becomes the 1st to 9th.
                    EndDate = otherRange.EndDate;
                }
            }
            // truthly, otherwise if other daterange ends NOT even a day before the current daterange begins
            else if (otherRange.EndDate < BeginDate)
            {
                // AND if the other range does not immediately preceed the current daterange
                if (otherRange.EndDate != BeginDate.AddDays(-1))
                {
                    return -1;
                }
                else
                {
                    BeginDate = otherRange.BeginDate;
                }
            }
            // otherwise if the two ranges overlap
            // AND the begin of the current daterange is lower than or equal to the other and its end is is higher than or equal to the end
            else if (otherRange.BeginDate >= BeginDate && otherRange.EndDate <= EndDate)
            {
                // do nothing, everything is there
                return 0;
            }
            else
            {
                // otherwise if other ends after the end of current daterange, change current end date value
                bool success = false;
                if (otherRange.EndDate >= EndDate)
                {
                    EndDate = otherRange.EndDate;
                    success = true;
                }

                // otherwise if other starts before the beginning of current daterange, change current start date value
                if (otherRange.BeginDate <= BeginDate)
                {
                    BeginDate = otherRange.BeginDate;
                    success = true;
                }

                // Overlapping but not contained means at least one bound must grow, so this throw
                // marks an input where neither bound moved.
                if (!success)
                    throw new ArgumentException("Strange Range");
            }
            return 0;
        }

        internal bool Contains(DateTime d)
        {
            // The time of d is dropped, so any moment within a covered day counts.
            return d.Date >= BeginDate && d.Date <= EndDate;
        }

        public override string ToString()
        {
            if (BeginDate == EndDate)
                return BeginDate.ToShortDateString();
            return string.Format("{0} - {1}", BeginDate.ToShortDateString(), EndDate.ToShortDateString());
        }
    }

    /// <summary>
    /// A collection class of non-overlapping date ranges
    /// </summary>
    public class DateRanges : GalaSoft.MvvmLight.ObservableObject
    {
        private ObservableCollection<DateRange> _Ranges;

        #region HelperFunctions

        /// <summary>
        /// Returns the DateRange of the week containing the provided DateTime, beginning at the supplied first day of week
        /// </summary>
        public static DateRange WeekFromDate(DateTime d, DayOfWeek firstDayOfWeek = DayOfWeek.Monday)
        {
            // Steps back to the most recent first day of week; adding 7 before the modulo keeps
            // the offset between 0 and 6, e.g. a Sunday with Monday first goes back 6 days.
            DateTime dt = d.AddDays(-(((d.DayOfWeek - firstDayOfWeek) + 7) % 7));
            return new DateRange { BeginDate = dt, EndDate = dt.AddDays(6) };
        }

        /// <summary>
        /// Returns the DateRange of the month containing the provided DateTime
        /// </summary>
        public static DateRange MonthFromDate(DateTime d)
        {
            DateTime dt = new DateTime(d.Year, d.Month, 1);
            // The month's last day comes from DaysInMonth, so February in a leap year ends on the
            // 29th.
            return new DateRange { BeginDate = dt, EndDate = dt.AddDays(DateTime.DaysInMonth(d.Year, d.Month) - 1) };
        }

        #endregion

        /// <summary>
        /// Constructs a collection without a daterange
        /// </summary>
        public DateRanges()
        {
        }

        /// <summary>
        /// Constructs a collection containing the daterange provided
        /// </summary>
        public DateRanges(DateTime preSelectFrom, DateTime preSelectTo)
        {
            AddRange(preSelectFrom, preSelectTo);
        }

        /// <summary>
        /// Provides the first daterange in this collection
        /// </summary>
        public DateRange FirstRange
        {
            get
            {
                if (Ranges.Count > 0)
                    return Ranges.First();
                return null;
            }
        }

        /// <summary>
        /// Provides the last daterange in this collection
        /// </summary>
        public DateRange LastRange
        {
            get
            {
                if (Ranges.Count > 0)
                    return Ranges.Last();
                return null;
            }
        }

        public bool Contains(DateTime d)
        {
            foreach (DateRange dr in Ranges)
            {
                if (dr.Contains(d))
                    return true;
            }

            return false;
        }

        /// <summary>
        /// Is the collection empty?
        /// </summary>
        public bool IsEmpty
        {
            get
            {
                return (Ranges.Count == 0);
            }
        }

        /// <summary>
        /// All the dates withion the dateranges in this collection
        /// </summary>
        public IEnumerable<DateTime> Dates
        {
            get
            {
                return GetDates();
            }
        }

        /// <summary>
        /// All the dates withion the dateranges in this collection
        /// </summary>
        public IEnumerable<DateTime> GetDates()
        {
            HashSet<DateTime> d = new HashSet<DateTime>();
            foreach (DateRange item in Ranges)
            {
                d.UnionWith(item.GetDates());
            }
            // A set removes duplicate days, but its enumeration order is not guaranteed to follow
            // the calendar.
            return d;
        }

        /// <summary>
        /// The underlying collection of DateRanges
        /// </summary>
        public ObservableCollection<DateRange> Ranges
        {
            get
            {
                if (_Ranges == null)
                {
                    _Ranges = new ObservableCollection<DateRange>();
                }
                return _Ranges;
            }
        }

        /// <summary>
        /// Clear the collection
        /// </summary>
        public void Clear()
        {
            if (Ranges.Count > 0)
            {
                Ranges.Clear();
                // Raises only IsEmpty, not the full set of change notifications that inserting
                // raises.
                RaisePropertyChanged("IsEmpty");
            }
        }

        /// <summary>
        /// Add the day of the supplied DateTime to the collection
        /// </summary>
        public bool AddDate(DateTime d)
        {
            // The result is always true; it does not show whether the day was already present.
            return InsertRange(new DateRange { BeginDate = d, EndDate = d });
        }

        /// <summary>
        /// Add a DateRange to the collection
        /// </summary>
        public bool AddRange(DateRange d)
        {
            return AddRange(d.BeginDate, d.EndDate);
        }

        /// <summary>
        /// Add a DateRange to the collection
        /// </summary>
        public bool AddRange(DateTime d_low, DateTime d_high)
        {
            // Reversed bounds are swapped, so a range is never stored with its end before its
            // begin.
            if (d_high < d_low)
                return InsertRange(new DateRange { BeginDate = d_high, EndDate = d_low });
            else
                return InsertRange(new DateRange { BeginDate = d_low, EndDate = d_high });
        }

        /// <summary>
        /// Remove a specific day of the collection, even from within a DateRanges item originally containing it
        /// </summary>
        /// <param name="d"></param>
        /// <returns>False if the sought after Day was not found in the collection</returns>
        public bool RemoveDate(DateTime d)
        {
            int c = -1;
            for (int i = 0; i <= Ranges.Count - 1; i++)
            {
                if (Ranges[i].Contains(d))
                {
                    c = i;
                    break;
                }
            }

            if (c < 0)
            {
                return false;
            }
            else
            {
                DateRange dr = Ranges[c];
                // The old range is replaced by its remaining pieces through AddRange, which keeps
                // the list sorted and merged.
                Ranges.RemoveAt(c);
                IEnumerable<DateRange> rr = dr.Remove(d);
                foreach (DateRange r in rr)
                {
                    AddRange(r);
                }
                if (!rr.Any())
                    RaiseChanged();
                return true;
            }
        }

        /// <summary>
        /// Remove a day range of the collection
        /// </summary>
        public int RemoveRange(DateRange d)
        {
            return RemoveRange(d.BeginDate, d.EndDate);
        }

        /// <summary>
        /// Remove a day range of the collection
        /// </summary>
        public int RemoveRange(DateTime d_low, DateTime d_high)
        {
            int c = 0;
            IEnumerable<DateTime> e;
            // Removal is done day by day, so a long range costs one search and reinsert per day;
            // the return value counts only days that were actually present.
            if (d_high < d_low)
                e = d_high.EnumerateDays(d_low);

            else
                e = d_low.EnumerateDays(d_high);

            foreach (DateTime d in e)
            {
                if (RemoveDate(d))
                {
                    c++;
                }
            }
            return c;
        }

        /// <summary>
        /// Updata bindings
        /// </summary>
        private void RaiseChanged()
        {
            RaisePropertyChanged("DumpRanges");
            RaisePropertyChanged("Dates");
            RaisePropertyChanged("IsEmpty");
            RaisePropertyChanged("Ranges");
            RaisePropertyChanged(() => FirstRange);
            RaisePropertyChanged(() => LastRange);
        }

        /// <summary>
        /// Encapsulated insert function for internal use only
        /// </summary>
        private bool InsertRange(DateRange r_new)
        {
            var idx = 0;
            var merge = -1;
            // Ranges are kept sorted and non-overlapping; the loop skips ranges lying entirely
            // before the new one and tries to merge the new range into the first one that does
            // not.
            foreach (DateRange r in Ranges)
            {
                merge = r.TryMergeRange(r_new);
                if (merge > 0)
                {
                    idx++;
                    continue;
                }

                break;
            }
            // In any 0 indicates something was changed - no reason to add
            // This may add it at the end of the list, so we will sort in the next step
            if (merge != 0)
                Ranges.Insert(idx, r_new);

            // Cleanup the mess if there is any state where it can be messy
            while (!CleanUpRanges())
            { }

            RaiseChanged();

            return true;
        }

        /// <summary>
        /// Cleanup all state where ranges could be messy
        /// </summary>
        private bool CleanUpRanges()
        {
            // True if its all done
            if (Ranges.Count < 2)
                return true;

            var cleanResult = true;
            var cleanedRanges = new List<DateRange>();

            // Go through all ranges and try to merge them, eliminating them if they can be merged
            var nextRange = Ranges[0];
            // Offset 1st foreach to elimite x=0; x<count; x++ and x++ in the forloop and the if-clause
            var max = Ranges.Count;
            // The loop runs one step past the last index so that the final accumulated range is
            // still added to the result.
            for (var i = 1; i <= max; i++)
            {
                // A successful merge absorbs Ranges[i] into nextRange, so it is left out of the
                // cleaned list.
                if (i < Ranges.Count && nextRange.TryMergeRange(Ranges[i]) == 0)
                {
                    cleanResult = false;
                    // merged nextRange eliminate and continue
                    continue;
                }

                // bump nextRange
                cleanedRanges.Add(nextRange);
                if (i < Ranges.Count)
                    nextRange = Ranges[i];
            }
            // better than going through all of Ranges post merge
            Ranges.Clear();
            foreach (var cr in cleanedRanges)
                Ranges.Add(cr);

            return cleanResult;
        }

        public override string ToString()
        {
            string s = "";
            foreach (DateRange r in Ranges)
            {
                s += r.ToString() + Environment.NewLine;
            }
            return s;
        }
    }

}
