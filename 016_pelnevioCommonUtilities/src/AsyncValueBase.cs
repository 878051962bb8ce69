using pelnevio.Common.Logging;
using System;
using System.ComponentModel;
using System.Linq;
using System.Threading.Tasks;

namespace pelnevio.Common.Utilities
{
    /// <summary>
    ///     Encapsulates an object that is loaded asyncronously and can trigger load-callbacks
    /// </summary>
    public abstract class AsyncValueBase : INotifyPropertyChanged
    {
        /// <summary>
        ///     Status of the value loading
        /// </summary>
        public enum LoadingStates
        {
            /// <summary>
            ///     The <see cref="AsyncValue{TReturnedValue,TLoadedValue}" /> has been created
            /// </summary>
            Created,

            /// <summary>
            ///     Waiting for the value to be required
            /// </summary>
            Waiting,

            /// <summary>
            ///     The value is loading
            /// </summary>
            Loading,

            /// <summary>
            ///     The value has been loaded
            /// </summary>
            Loaded,

            /// <summary>
            ///     The underlying value has been changed and requires reloading
            /// </summary>
            Changed,

            /// <summary>
            ///     An error occured while loading
            /// </summary>
            Faulted,

            /// <summary>
            ///     The load has been cancelled
            /// </summary>
            Canceled,

            /// <summary>
            ///     The loading is running for a longer time
            /// </summary>
            Delayed,

            /// <summary>
            ///     The loading is a lot of time
            /// </summary>
            DelayedMore,

            Refreshing
        }

        public delegate void LoadingDoneEventHandler(object sender, EventArgs arg);

        private static readonly LogService log = new LogService(NLog.LogManager.GetCurrentClassLogger());

        /// <summary>
        ///     Wether to start loading the value when it is required the first time
        /// </summary>
        protected bool AutoLoading;

        /// <summary>
        ///     Callback to be executed when loading has finished
        /// </summary>
        protected EventHandler OnLoadedCallback;

        private LoadingStates _LoadingState = LoadingStates.Created;

        private PropertyChangedEventHandler PropertyChangedEvent;
        /// <summary>
        /// The maximum retries until this loader retrys
        /// </summary>
        public readonly int MaxRetries = 300;
        /// <summary>
        /// delay time between two retries
        /// </summary>
        public readonly int RetryDelay = 200;

        /// <summary>
        ///     Initializes a new instance of the <see cref="AsyncValueBase" /> class.
        /// </summary>
        protected AsyncValueBase()
        {
            AutoLoading = true;
        }

        /// <summary>
        ///     Fires when loading of the value has finished
        /// </summary>
        public event LoadingDoneEventHandler LoadingDone;

        /// <summary>
        ///     Fires when loading of the value has finished
        /// </summary>
        protected void _LoadingDone()
        {
            // The constructor callback runs before subscribers of the LoadingDone event.
            if (OnLoadedCallback != null)
            {
                OnLoadedCallback(this, null);
            }

            LoadingDone?.Invoke(this, null);
        }

        /// <summary>
        ///     Set the LoadingState and automatic updates the <see cref="IsBusy" /> and <see cref="StatusText" /> properties
        /// </summary>
        protected void SetLoadingState(LoadingStates newState)
        {
            if (newState != _LoadingState)
            {
                // Any move to Loading after the first one is recorded as Refreshing, so IsBusy is
                // false during a reload and StatusText shows the refresh text instead of the
                // loading text.
                if (_LoadingState != LoadingStates.Created && newState == LoadingStates.Loading)
                {
                    _LoadingState = LoadingStates.Refreshing;
                }
                else
                {
                    _LoadingState = newState;
                }

                // LoadingState, IsBusy and StatusText all derive from the state field, so all
                // three are raised together whenever the state actually changes.
                RaisePropertyChanged(nameof(LoadingState));
                RaisePropertyChanged(nameof(IsBusy));
                RaisePropertyChanged(nameof(StatusText));
            }
        }

        /// <summary>
        ///     Gets the current status of the value loading
        /// </summary>
        public LoadingStates LoadingState => _LoadingState;

        /// <summary>
        ///     Gets a value indicating whether the value is loading or waiting for loading
        /// </summary>
        public bool IsBusy => new[] { LoadingStates.Loading, LoadingStates.Waiting }.Contains(LoadingState);

        /// <summary>
        /// Get a text for the current loading state
        /// </summary>
        public string StatusText
        {
            get
            {
                switch (LoadingState)
                {
                    case LoadingStates.Created:
                        return "Bereit";
                    case LoadingStates.Waiting:
                        return "Warte auf Daten...";
                    case LoadingStates.Loading:
                        return "Wird geladen...";
                    case LoadingStates.Loaded:
                        return "Geladen";
                    case LoadingStates.Changed:
                        return "Geändert";
                    case LoadingStates.Refreshing:
                        return "Prüfe auf Aktualisierungen...";
                    case LoadingStates.Faulted:
                        return "Fehler";
                    case LoadingStates.Canceled:
                        return "Abgebrochen";
                    // Delayed and DelayedMore have no text of their own and fall through to this
                    // one.
                    default:
                        return "Unbekannt";
                }
            }
        }

        /// <summary>
        ///     Occurs when a property value changes.
        /// </summary>
        public event PropertyChangedEventHandler PropertyChanged
        {
            // Add and remove build a new combined delegate and assign it back, so a subscriber is
            // only added or removed once that assignment finishes.
            add => PropertyChangedEvent = (PropertyChangedEventHandler)Delegate.Combine(PropertyChangedEvent, value);
            remove => PropertyChangedEvent = (PropertyChangedEventHandler)Delegate.Remove(PropertyChangedEvent, value);
        }

        /// <summary>
        ///     Invokes the <see cref="PropertyChanged" />
        /// </summary>
        protected void RaisePropertyChanged(string PropertyName)
        {
            PropertyChangedEvent?.Invoke(this, new PropertyChangedEventArgs(PropertyName));
        }

        /// <summary>
        /// Load the value now, retrying up to <see cref="MaxRetries"/> times
        /// <example> This is an example of how to call this method.
        ///     <code>
        ///      bool loadingResult = await loader.LoadNowAsync(false);
        ///      if (loadingResult)
        ///      {
        ///         handle successful loading
        ///      }
        ///      else
        ///      {
        ///         handle Error
        ///      }
        /// 
        ///     </code>
        /// </example>
        /// </summary>
        /// <param name="forceReload">If <c>true</c> reload even if the value has already been loaded</param>
        /// <returns><c>true</c> if value was loaded before the retries ran out, <c>false</c> otherwise</returns>
        public async Task<bool> LoadNowAsync(bool forceReload)
        {
            var tries = 0;
            bool ret = await _LoadNowAsync(forceReload);
            // A false result from _LoadNowAsync leads to another try after RetryDelay, whether the
            // load failed or another load was already running.
            while (!ret && tries < MaxRetries)
            {
                await Task.Delay(RetryDelay);
                ret = await _LoadNowAsync(forceReload);
                tries++;
            }

            // The result only checks whether the retry budget was left. With MaxRetries at 300 and
            // RetryDelay at 200 ms, a value that never loads keeps this loop going for about 60
            // seconds.
            return tries < MaxRetries;
        }


        /// <summary>
        /// Load the value now, doesn't return or throw an exception.
        /// It should only called if it errros have been handled in the LoadingDone callback
        /// Call <see cref="Value"/> to read the value after loading has finished
        /// </summary>
        public async void LoadNow()
        {
            // A second call while a first load runs does nothing. Once the state is Refreshing,
            // though, this check no longer applies.
            if (LoadingState != LoadingStates.Loading)
            {
                // The async void method gives the caller nothing to await. Results and failures
                // are seen only through LoadingState and the LoadingDone callbacks.
                var _ = await LoadNowAsync(false);
            }
        }

        protected abstract Task<bool> _LoadNowAsync(bool forceReload);
    }
}
