using System;
using System.Threading;

namespace pelnevio.ThirdParty.CSharp
{
    /// <summary>
    /// Holds a machine-wide named mutex ("Global\{appGuid}") while the instance lives; the constructor waits
    /// up to timeOut milliseconds for it and throws SingleInstanceTimeoutException when another holder keeps it.
    /// </summary>
    public class SingleGlobalInstance : IDisposable
    {
        private readonly Mutex _mutex;
        private bool _hasHandle;

        public SingleGlobalInstance(int timeOut, string appGuid)
        {
            _mutex = new Mutex(false, $"Global\\{{{appGuid}}}");
            try
            {
                _hasHandle = timeOut < 0 ? _mutex.WaitOne(Timeout.Infinite, false) : _mutex.WaitOne(timeOut, false);
            }
            catch (AbandonedMutexException)
            {
                // the previous holder ended without releasing: the lock is ours now
                _hasHandle = true;
            }

            if (!_hasHandle)
            {
                _mutex.Dispose();
                throw new SingleInstanceTimeoutException($"Timeout waiting for exclusive access on SingleGlobalInstance {appGuid}");
            }
        }

        public void Dispose()
        {
            if (_hasHandle)
            {
                _mutex.ReleaseMutex();
                _hasHandle = false;
            }
            _mutex.Dispose();
        }

        [Serializable]
        public class SingleInstanceTimeoutException : Exception
        {
            public SingleInstanceTimeoutException(string message) : base(message)
            {
            }
        }
    }
}
