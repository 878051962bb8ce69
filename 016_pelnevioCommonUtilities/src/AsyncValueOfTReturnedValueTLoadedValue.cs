using GalaSoft.MvvmLight;
using pelnevio.Common.Logging;
using System;
using System.Threading.Tasks;

namespace pelnevio.Common.Utilities
{
    /// <summary>
    /// An Async Value that calls a loader
    /// </summary>
    /// <typeparam name="TReturnedValue">Type to be returned</typeparam>
    /// <typeparam name="TLoadedValue">Type to be loaded</typeparam>
    /// <seealso cref="pelnevio.Common.Utilities.AsyncValueBase{TReturnedValue}"/>
    public class AsyncValue<TReturnedValue, TLoadedValue> : AsyncValueBase<TReturnedValue>
    {
        private static readonly LogService log = new LogService(NLog.LogManager.GetCurrentClassLogger());

        /// <summary>
        ///     loader to use to load the underlying value
        /// </summary>
        protected Func<Task<TLoadedValue>> Loader;

        /// <summary>
        ///     Converter from loaded value to returned value
        /// </summary>
        protected Func<TLoadedValue, TReturnedValue> Converter;

        public AsyncValue(
            Func<Task<TLoadedValue>> loader,
            Func<TLoadedValue, TReturnedValue> converter,
            TReturnedValue valueWhenLoading = default,
            bool autoLoading = true,
            EventHandler onLoadedCallback = null
        )
        {
            Loader = loader;
            ValueWhenLoading = valueWhenLoading;
            AutoLoading = autoLoading;
            OnLoadedCallback = onLoadedCallback;
            Converter = converter;
        }

        /// <summary>
        ///     Forces the value to load new the next time it is required
        /// </summary>
        public void Reset()
		{
            // The value is cleared and the state set to Waiting. Value then returns the
            // placeholder until LoadNow or LoadNowAsync is called; reading Value alone does not
            // start a new load.
            _Value = default;
            SetLoadingState(LoadingStates.Waiting);
            RaiseValueChanged("Reset");
		}

        /// <summary>
        ///     Starts loading the value immediately
        /// </summary>
        /// <returns>True if the value could be loaded at first try</returns>
        protected override async Task<bool> _LoadNowAsync(bool forceReload)
        {
            // While a load is in progress this returns false, which makes LoadNowAsync wait and
            // try again instead of starting a second loader call.
            if (LoadingState == LoadingStates.Loading)
            {
                return false;
            }
            if (LoadingState == LoadingStates.Loaded && !forceReload)
            {
                return true;
            }

            // After the first load, SetLoadingState records Refreshing here instead of Loading, so
            // the check above does not hold off a second concurrent load.
            SetLoadingState(LoadingStates.Loading);

            try
            {
                var loadedValue = await Loader();

                // If the loader or the converter throws, _Value is left unchanged and the state
                // becomes Faulted.
                _Value = Converter(loadedValue);

                // The state changes before the value change is raised, so bound views that read
                // Value get the new _Value and not the placeholder.
                SetLoadingState(LoadingStates.Loaded);

                RaiseValueChanged("Loader Finished");

                // let hooks know _value has finished loading
                _LoadingDone();

                return true;
            }
            catch (Exception e)
            {
                log.Error(e, "Error while Loading");
                SetLoadingState(LoadingStates.Faulted);
                return false;
            }
        }
    }
}
