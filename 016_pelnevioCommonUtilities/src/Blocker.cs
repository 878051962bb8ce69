/*
 * Blocks the caller until a worker thread signals a ManualResetEvent, then returns the output
 * field, or throws TimeoutException after five seconds without a signal.
 */
using System;
using System.Threading;

namespace pelnevio.Common.Utilities
{
    public class Blocker
    {
        private const int TIMEOUT_MILLISECONDS = 5000;

        private ManualResetEvent manualResetEvent;

        private string output;

        public Blocker()
        {
        }

        public string WaitForResult()
        {
            // The event is created before the thread starts, because DoWork signals it.
            manualResetEvent = new ManualResetEvent(false);
            new Thread(DoWork).Start();
            if (!manualResetEvent.WaitOne(TIMEOUT_MILLISECONDS))
            {
                throw new TimeoutException();
            }

            return output;
        }

        private void DoWork()
        {
            manualResetEvent.Set();
        }
    }
}
