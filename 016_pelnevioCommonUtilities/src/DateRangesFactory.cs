using System;
using System.Linq;


namespace pelnevio.Common.Utilities
{
    /// <summary>
    /// A factory class for helping with handy defaults of DateRanges
    /// </summary>
    public class DateRangesFactory
    {
        private static DateRangesFactory _Instance;

        public DateRangesFactory()
        {
        }

        /// <summary>
        /// The single shared instance of this factory
        /// </summary>
        public static DateRangesFactory Instance
        {
            get
            {
                if (_Instance == null)
                {
                    _Instance = new DateRangesFactory();
                }
                return _Instance;
            }
        }

        /// <summary>
        /// Generate an instance of DateRanges intialized from today.00:00 up to today+n days
        /// </summary>
        [System.Runtime.CompilerServices.IndexerName("DaysFromToday")]
        public DateRanges this[int days]
        {
            get
            {
                // The range includes both today and the final day, so 0 gives just today and 7
                // gives eight days.
                return new DateRanges(DateTime.Now.Date, DateTime.Now.Date.AddDays(days));
            }
        }

        /// <summary>
        /// Generate an instance of DateRanges intialized with today's week, spanning weeks
        /// </summary>
        public DateRanges WeeksFromToday(int weeks)
        {
            // Weeks start on Monday, the default of WeekFromDate, so the result begins at the
            // current week's Monday, not at today.
            DateRange r = DateRanges.WeekFromDate(DateTime.Today);
            DateTime d = r.BeginDate;
            // Ends on the last day of the final week: 2 weeks gives 14 days from that Monday.
            return new DateRanges(d, d.AddDays((weeks * 7) - 1));
        }

        /// <summary>
        /// Generate an instance of DateRanges intialized with this week
        /// </summary>
        public DateRanges OneWeekFromToday
        {
            get
            {
                return WeeksFromToday(1);
            }
        }
    }
}
