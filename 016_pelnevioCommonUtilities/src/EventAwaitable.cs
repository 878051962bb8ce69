/*
 * Lets a subclass await an event: ContinueSignal waits on a semaphore that WaitingEventHander
 * releases once HandleAwaitedResult has run.
 */
using System;
using System.Threading;
using System.Threading.Tasks;

namespace pelnevio.Common.Utilities
{
    public class EventAwaitable
    {
        private SemaphoreSlim _signal;

        private SemaphoreSlim Signal
        {
            get
            {
                if (_signal == null)
                {
                    // The count starts at 0, so a wait stays pending until a release.
                    _signal = new SemaphoreSlim(0, 1);
                }
                return _signal;
            }
        }

        protected Task ContinueSignal
        {
            get
            {
                return this.Signal.WaitAsync();
            }
        }

        protected void WaitingEventHander(object sender, EventArgs arg)
        {
            HandleAwaitedResult(sender, arg);
            // After the release the semaphore is dropped, so the next wait makes a fresh one and
            // waits for the next event.
            this.Signal.Release();
            _signal.Dispose();
            _signal = null;
        }

        protected virtual void HandleAwaitedResult(object sender, EventArgs arg)
        {
            throw new NotImplementedException();
        }
    }
}
