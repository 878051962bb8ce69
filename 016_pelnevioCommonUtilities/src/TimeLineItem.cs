/*
 * Holds a mutable begin and end date as an ITimelineItem, with a shared Empty instance created on
 * first access.
 */
using System;


namespace pelnevio.Common.Utilities
{
    /// <summary>
    /// A fill item for a DateRange that has specific Days to fill
    /// </summary>
    public class TimeLineItem : ITimelineItem
    {
        private static TimeLineItem _Empty;
        private DateTime _BeginDate;
        private DateTime _EndDate;

        public TimeLineItem()
        { }

        public static TimeLineItem Empty
        {
            get
            {
                if (_Empty == null)
                {
                    // Both dates are DateTime.MinValue; the instance is shared and mutable, so
                    // changing its dates changes what every later Empty caller sees.
                    _Empty = new TimeLineItem { BeginDate = DateTime.MinValue, EndDate = DateTime.MinValue };
                }
                return _Empty;
            }
        }

        #region ITimelineItem Members

        public DateTime BeginDate
        {
            get
            {
                return _BeginDate;
            }
            set
            {
                // Stored as given, keeping the time of day, unlike DateRange, which keeps only the
                // date.
                _BeginDate = value;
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
                _EndDate = value;
            }
        }

        #endregion
    }

}
