using System;

namespace pelnevio.Common.Utilities
{
    /// <summary>
    /// Timeline item exposing settable begin and end dates.
    /// </summary>
    public interface ITimelineItem
    {
        DateTime BeginDate { get; set; }
        DateTime EndDate { get; set; }
    }
}
