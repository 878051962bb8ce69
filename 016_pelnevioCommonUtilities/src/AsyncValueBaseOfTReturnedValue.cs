using GalaSoft.MvvmLight;
using pelnevio.Common.Logging;

namespace pelnevio.Common.Utilities
{
    /// <summary>
    ///     Encapsulates an object that is loaded asyncronously and can trigger load-callbacks
    /// </summary>
    public abstract class AsyncValueBase<TReturnedValue> : AsyncValueBase
    {
        private static readonly LogService log = new LogService(NLog.LogManager.GetCurrentClassLogger());

        /// <summary>
        ///     The <see cref="TReturnedValue" /> Value
        /// </summary>
        protected TReturnedValue _Value;

        /// <summary>
        ///     Gets or sets the value to be returned when loading has to be completed
        /// </summary>
        protected TReturnedValue ValueWhenLoading;

        /// <summary>
        ///     Initializes a new instance of the <see cref="AsyncValueBase" /> class.
        /// </summary>
        protected AsyncValueBase()
        {
            ValueWhenLoading = default;
        }

        /// <summary>
        ///     Gets the value which might take some time to get loaded or a default value that is set when the value is still
        ///     loading
        /// </summary>
        public TReturnedValue Value
        {
            get
            {
                // The first read starts the load, or marks the value as Waiting if loading is
                // manual. Either way the placeholder is returned, because LoadNow does not block.
                if (LoadingState == LoadingStates.Created)
                {
                    if (AutoLoading)
                    {
                        LoadNow();
                    }
                    else
                    {
                        SetLoadingState(LoadingStates.Waiting);
                    }

                    return ValueWhenLoading;
                }
                // During Refreshing this falls through and returns the previously loaded value
                // rather than the placeholder.
                if (LoadingState == LoadingStates.Loading || LoadingState == LoadingStates.Waiting)
                {
                    return ValueWhenLoading;
                }
                return _Value;
            }
            set
            {
                // Setting the value leaves LoadingState as it is, so while loading or waiting the
                // getter still returns the placeholder.
                _Value = value;
                RaiseValueChanged("set");
            }
        }

        /// <summary>
        ///     Raises <see cref="AsyncValueBase.PropertyChanged" /> for <see cref="Value" />
        /// </summary>
        protected void RaiseValueChanged(string reason)
        {
            // The arguments are passed as a lambda so the array is only built when debug logging
            // asks for it.
            log.Debug("Updating Value ({0})", () => new object[] { reason });
            RaisePropertyChanged(nameof(Value));
        }
    }
}
