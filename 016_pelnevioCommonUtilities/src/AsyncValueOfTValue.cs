/*
 * Specializes the two-type AsyncValue for a loaded value that is exposed unchanged, passing an
 * identity conversion (v => v) to the base constructor along with the other arguments.
 */
using pelnevio.Common.Utilities;
using System;
using System.Threading.Tasks;

namespace pelnevio.Common.Utilities
{
    public class AsyncValue<TValue> : AsyncValue<TValue, TValue>
    {
        /// <summary>
        /// The loaded value is taken as it is.
        /// </summary>
        public AsyncValue(
            Func<Task<TValue>> loader,
            TValue valueWhenLoading = default,
            bool autoLoading = true,
            EventHandler onLoadedCallback = null
        ) : base(loader, v => v, valueWhenLoading, autoLoading, onLoadedCallback)
        {
        }
    }
}
