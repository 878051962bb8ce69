/*
 * Watches a folder for files that match a filter and delays the Changed notification until the
 * changes stop. Each change from the FileSystemWatcher restarts a 1.5-second one-shot timer. Only
 * when the timer runs out without another change is Changed raised, with the sender and arguments
 * of the last change. Only the watcher's Changed event is hooked. Suspend returns a disposable
 * object that turns off the watcher's events until it is disposed.
 */
using System;
using System.IO;
using pelnevio.Common.Logging;

namespace pelnevio.Common.Utilities
{
    public class LazyFolderWatcher
    {
        // lazily handle changes
        void OnChanged(object sender, FileSystemEventArgs e)
        {
            log.Debug(string.Format("{0}: {1}", e.ChangeType, e.FullPath));

            // Only the last change of a burst is kept, so earlier arguments in the burst are never
            // reported.
            _LastSender = sender;
            _LastArgs = e;

            // Stop followed by Start restarts the countdown. Changes at 0 s, 1.0 s and 2.0 s
            // produce a single Changed at 3.5 s.
            _Timer.Stop();
            _Timer.Start();
        }

        /// <summary>
        /// The delay is in milliseconds, because it is passed to System.Timers.Timer as its
        /// interval.
        /// </summary>
        const double DELAY_BEFORE = 1500;

        private string _Folder;
        private FileSystemWatcher _Watcher;

        private string _Filter;
        private bool _Reporting = true;
        private System.Timers.Timer _Timer;
        private object _LastSender;
        private FileSystemEventArgs _LastArgs;

        public delegate void ChangedEventHandler(object sender, FileSystemEventArgs e);

        private static readonly LogService log = new LogService(NLog.LogManager.GetCurrentClassLogger());

        private ChangedEventHandler ChangedEvent;
        public event ChangedEventHandler Changed
        {
            add
            {
                ChangedEventHandler changedEventHandler = ChangedEvent;
                ChangedEventHandler changedEventHandler2;
                // Adds the handler without a lock: the combined delegate is written only if the
                // field still holds the value that was read, and otherwise the loop retries with
                // the newer value.
                do
                {
                    changedEventHandler2 = changedEventHandler;
                    ChangedEventHandler value2 = (ChangedEventHandler)Delegate.Combine(changedEventHandler2, value);
                    changedEventHandler = System.Threading.Interlocked.CompareExchange<ChangedEventHandler>(ref ChangedEvent, value2, changedEventHandler2);
                }
                while (changedEventHandler != changedEventHandler2);
            }
            remove
            {
                ChangedEventHandler changedEventHandler = ChangedEvent;
                ChangedEventHandler changedEventHandler2;
                // Uses the same retry loop as add, but with Delegate.Remove.
                do
                {
                    changedEventHandler2 = changedEventHandler;
                    ChangedEventHandler value2 = (ChangedEventHandler)Delegate.Remove(changedEventHandler2, value);
                    changedEventHandler = System.Threading.Interlocked.CompareExchange<ChangedEventHandler>(ref ChangedEvent, value2, changedEventHandler2);
                }
                while (changedEventHandler != changedEventHandler2);
            }
        }
        public LazyFolderWatcher(string directory, string filter)
        {
            _Folder = directory;
            _Filter = filter;
            _Watcher = new FileSystemWatcher(directory)
            {
                Filter = filter,
                EnableRaisingEvents = true
            };
            _Watcher.NotifyFilter =
                NotifyFilters.Attributes |
                NotifyFilters.CreationTime |
                NotifyFilters.DirectoryName |
                NotifyFilters.FileName |
                NotifyFilters.LastAccess |
                NotifyFilters.LastWrite |
                NotifyFilters.Security |
                NotifyFilters.Size;

            _Timer = new System.Timers.Timer(DELAY_BEFORE);
            _Timer.Enabled = false;
            // With AutoReset off, the timer fires only once for each quiet period.
            _Timer.AutoReset = false;
            _Timer.Elapsed += RaiseNow;

            _Watcher.Changed += OnChanged;

            log.Info(string.Format("{0} in {1} are now being watched", filter, directory));

        }

        /// <summary>
        /// System.Timers.Timer raises Elapsed on a thread-pool thread, so Changed handlers run off
        /// the thread that caused the change.
        /// </summary>
        private void RaiseNow(object sender, System.Timers.ElapsedEventArgs e)
        {
            if (this.ChangedEvent != null)
                ChangedEvent.Invoke(_LastSender, _LastArgs);
        }

        public class WatchSuspender : IDisposable
        {
            private LazyFolderWatcher _Watcher;
            private bool disposedValue;

            public WatchSuspender(LazyFolderWatcher watcher)
            {
                _Watcher = watcher;
                // Events stop as soon as the suspender is created.
                _Watcher._Watcher.EnableRaisingEvents = false;
            }

            protected virtual void Dispose(bool disposing)
            {
                if (!disposedValue)
                {
                    // Events are turned back on only once, and only through an explicit Dispose.
                    if (disposing)
                        _Watcher._Watcher.EnableRaisingEvents = true;
                }
                disposedValue = true;
            }
            public void Dispose()
            {
                Dispose(true);
            }
        }
        public WatchSuspender Suspend()
        {
            return new WatchSuspender(this);
        }

        /// <summary>
        /// Reads false while a suspender is active.
        /// </summary>
        public bool IsEnabled
        {
            get { return this._Watcher.EnableRaisingEvents; }
        }
    }
}
