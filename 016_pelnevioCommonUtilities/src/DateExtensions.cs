using System;
using System.Collections.Generic;
using System.Globalization;

namespace pelnevio.Common.Utilities
{
    /// <summary>
    /// Date helpers used as extension methods by the date ranges, caches, calendars and counters.
    /// </summary>
    public static class DateExtensions
    {
        /// <summary>
        /// Each day from from to to, both included; nothing when to lies before from.
        /// </summary>
        public static IEnumerable<DateTime> EnumerateDays(this DateTime from, DateTime to)
        {
            for (var day = from.Date; day <= to.Date; day = day.AddDays(1))
                yield return day;
        }

        /// <summary>
        /// Days since the last firstDayOfWeek: 0 on that day itself, up to 6.
        /// </summary>
        public static int IntWeekDay(this DateTime d, DayOfWeek firstDayOfWeek)
        {
            return ((d.DayOfWeek - firstDayOfWeek) + 7) % 7;
        }

        /// <summary>
        /// The firstDayOfWeek on or before d, with d's time of day.
        /// </summary>
        public static DateTime StartOfWeek(this DateTime d, DayOfWeek firstDayOfWeek)
        {
            return d.AddDays(-d.IntWeekDay(firstDayOfWeek));
        }

        /// <summary>
        /// The start of the period of the given resolution that holds d (weeks start on Monday);
        /// Exact gives d unchanged.
        /// </summary>
        public static DateTime ReduceTo(this DateTime d, DateResolutions resolution)
        {
            switch (resolution)
            {
                case DateResolutions.Second:
                    return new DateTime(d.Year, d.Month, d.Day, d.Hour, d.Minute, d.Second);
                case DateResolutions.Minute:
                    return new DateTime(d.Year, d.Month, d.Day, d.Hour, d.Minute, 0);
                case DateResolutions.Hour:
                    return new DateTime(d.Year, d.Month, d.Day, d.Hour, 0, 0);
                case DateResolutions.Day:
                    return d.Date;
                case DateResolutions.Week:
                    return d.Date.StartOfWeek(DayOfWeek.Monday);
                case DateResolutions.Month:
                    return new DateTime(d.Year, d.Month, 1);
                case DateResolutions.Quarter:
                    return new DateTime(d.Year, (d.Month - 1) / 3 * 3 + 1, 1);
                case DateResolutions.Year:
                    return new DateTime(d.Year, 1, 1);
                default:
                    return d;
            }
        }

        /// <summary>
        /// A German label for the period of the given resolution that holds d, e.g. "KW 7 2024",
        /// "Februar 2024", "Q1 2024".
        /// </summary>
        public static string FormatTo(this DateTime d, DateResolutions resolution)
        {
            var culture = CultureInfo.GetCultureInfo("de-DE");
            switch (resolution)
            {
                case DateResolutions.Second:
                    return d.ToString("dd.MM.yyyy HH:mm:ss", culture);
                case DateResolutions.Minute:
                    return d.ToString("dd.MM.yyyy HH:mm", culture);
                case DateResolutions.Hour:
                    return d.ToString("dd.MM.yyyy HH:00", culture);
                case DateResolutions.Day:
                    return d.ToString("dd.MM.yyyy", culture);
                case DateResolutions.Week:
                    var week = ISOWeek(d);
                    return $"KW {week.Item2} {week.Item1}";
                case DateResolutions.Month:
                    return $"{Helpers.GetMonthName(d.Month)} {d.Year}";
                case DateResolutions.Quarter:
                    return $"Q{(d.Month - 1) / 3 + 1} {d.Year}";
                case DateResolutions.Year:
                    return d.Year.ToString();
                default:
                    return d.ToString(culture);
            }
        }

        // (year, week) of the ISO 8601 week that holds d; the year is that of the week's Thursday.
        private static Tuple<int, int> ISOWeek(DateTime d)
        {
            var thursday = d.Date.StartOfWeek(DayOfWeek.Monday).AddDays(3);
            return Tuple.Create(thursday.Year, (thursday.DayOfYear - 1) / 7 + 1);
        }
    }
}
