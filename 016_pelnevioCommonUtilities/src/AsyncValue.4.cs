using pelnevio.Common.Utilities;

namespace pelnevio.Common.Utilities
{
    /// <summary>
    /// Shorthand for the case where both type arguments are the same type.
    /// </summary>
    public class AsyncValue<TValue> : AsyncValue<TValue, TValue>
    {}
}
