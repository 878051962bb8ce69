using System;


namespace pelnevio.Common.Utilities
{
    /// <summary>
    /// Handle a Calendar's selection of Dates
    /// </summary>
    public class DateSelectionHandler : IDateSelectionHandler
    {
        public delegate bool SelectDateDelegate(DateTime d, object token);
        public delegate bool SelectDateRangeDelegate(DateRange r, object token);

        private SelectDateDelegate _SelectedDate;

        private SelectDateRangeDelegate _SelectedRange;

        /// <summary>
        /// Create a Date Selection Handler
        /// </summary>
        /// <param name="selectedDate"></param>
        /// <param name="selectedRange"></param>
        public DateSelectionHandler(SelectDateDelegate selectedDate, SelectDateRangeDelegate selectedRange)
        {
            _SelectedDate = selectedDate;
            _SelectedRange = selectedRange;
        }

        #region IDateSelectionHandler Members

        /// <summary>
        /// Selection callback on a Calendar for a specific date
        /// </summary>
        public bool Selected(DateTime selectedDate, object token)
        {
            // Both delegates are called without a null check, so a handler built with null
            // callbacks throws on selection.
            return _SelectedDate(selectedDate, token);
        }

        /// <summary>
        /// Selection callback on a Calendar for a date range
        /// </summary>
        public bool Selected(DateRange dateRange, object token)
        {
            return _SelectedRange(dateRange, token);
        }

        /// <summary>
        /// Visibility callback of current Calendar view
        /// </summary>
        public void Visible(DateTime lowestDate, DateTime highestDate)
        {
        }

        #endregion
    }

}
