/*
 * Two awaitable helpers whose bodies only await Task.Delay(0), which completes at once, so callers
 * see no real pause.
 */
using System;
using System.Threading.Tasks;

namespace pelnevio.Common.Utilities
{
    public static class DebugHelper
    {
        public static async Task DebugDelay()
        {
            await Task.Delay(0);
        }

        public static async Task UiDebugDelay()
        {
            await Task.Delay(0);
        }
    }
}
