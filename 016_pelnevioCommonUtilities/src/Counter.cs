using System;

namespace pelnevio.Common.Utilities
{
    /// <summary>
    /// Generator that hands out values, calling the supplied step function to get each following
    /// value.
    /// </summary>
    public class Counter<T>
    {
        Func<T, T> _CountDelegate;
        T _Next;

        /// <summary>
        /// Creates a counter
        /// </summary>
        /// <param name="countDelegate">The function for incrementing the count</param>
        /// <param name="first">The first value</param>
        public Counter(Func<T, T> countDelegate, T first)
        {
            _CountDelegate = countDelegate;
            _Next = first;
        }

        /// <summary>
        /// Gets the next number in the sequence.
        /// </summary>
        public T GetNext()
        {
            try
            {

                // The finally block moves to the next value after the current one is chosen for
                // return, so the first call returns first. A step that throws still lets that
                // value escape unless the finally itself fails.
                return _Next;
            }
            finally
            {
                _Next = _CountDelegate(_Next);
            }
        }
    }


}
