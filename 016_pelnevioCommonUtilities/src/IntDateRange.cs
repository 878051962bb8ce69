namespace pelnevio.Common.Utilities
{
    /// <summary>
    /// A collection class of exclusive ranges with integer values
    /// </summary>
    public class IntDateRange : ExclusiveDateRanges<int>
    {
    }
}
