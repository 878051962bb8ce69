using System;

namespace pelnevio.Common.Utilities
{
    /// <summary>
    /// Timeline item exposing a settable end date.
    /// </summary>
    public interface ITimelineItem
    {
        DateTime EndDate { get; set; }
    }
}
