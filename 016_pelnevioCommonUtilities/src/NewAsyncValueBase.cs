/*
 * Wraps a value read by an asynchronous getter and written back by an asynchronous setter, and
 * tracks it through the ValueStates states, raising ValueState, IsDirty and IsBusy notifications
 * on each change. Reading Value or FormattedValue while Waiting with auto-loading starts a
 * background load; until it ends, readers get the ValueWhile… placeholders and the "#…" texts.
 * Setting Value either commits at once through CommitValueAsync or marks the value Dirty for a
 * later commit or Undo. AsyncValueWrapper offers the same IAsyncValue<object> surface
 * synchronously, over a getter/setter pair or a stored value.
 */
using pelnevio.Common.Logging;
using System;
using System.Diagnostics;
using System.Threading.Tasks;
using GalaSoft.MvvmLight;
using NLog;

namespace pelnevio.Common.Utilities
{
    /// <summary>
    /// Exposes the value, its display text and its state to data binding; loads start lazily from
    /// the getters or explicitly through LoadValueAsync.
    /// </summary>
    public class NewAsyncValueBase<T> : ObservableObject, IAsyncValue<T>
    {
        /// <summary>
        /// IsBusy is true in every state except Ready.
        /// </summary>
        public enum ValueStates
        {
            /// <summary>
            /// Angelegt, Wert abgerufen - warte auf Ergebnis
            /// </summary>
            Waiting,
            /// <summary>
            /// Wert wird von Quelle gelesen
            /// </summary>
            Loading,
            /// <summary>
            /// Wert wird in Quelle geschrieben
            /// </summary>
            Saving,
            /// <summary>
            /// Wert wurde geändert, noch nicht geschrieben
            /// </summary>
            Dirty,
            /// <summary>
            /// Wird von Datenbank verzögert (z.B. bei MultipleRecord, wenn kein Default Value vorhanden ist)
            /// </summary>
            Delayed,
            /// <summary>
            /// Fehler, Status ist möglicherweise nicht aktuell?
            /// </summary>
            Faulty,
            /// <summary>
            /// Geladen und in Ordnung
            /// </summary>
            Ready
        }

		/// <summary>
		/// Called by GetValueAsync and LoadValueAsync; the constructor taking only isAutoLoading
		/// leaves it null, and a load then fails inside LoadValueAsync's try and ends Faulty.
		/// </summary>
		protected GetValueAsyncDelegate _GetValue;
        protected SetValueAsyncDelegate _SetValue;
        protected FormatterAsyncDelegate _FormatValue;
        protected OnDirtyDelegate _OnDirty;
        /// <summary>
        /// The getter-only and isAutoLoading constructors keep auto-save on, while the
        /// getter/setter constructor turns it off unless isAutoSaving is passed.
        /// </summary>
        protected bool _IsAutoLoading = true;
        private bool _IsAutoSaveEnabled = true;
        
        public bool IsAutoSaveEnabled
        {
            get { return _IsAutoSaveEnabled; }
            set { _IsAutoSaveEnabled = value; }
        }

        private T _ValueWhileLoading;
        private T _ValueWhileFaulted;
        private T _ValueWhileDelayed;
        private ValueStates _ValueState = ValueStates.Waiting;
        /// <summary>
        /// Holds only the value before the last assignment, so Undo goes back one step.
        /// </summary>
        private T _UndoValue;
        #region IAsyncBase
		public T ValueWhileLoading
		{
			get { return _ValueWhileLoading; }
			set { _ValueWhileLoading = value; }
		}

		public T ValueWhileFaulted
		{
			get { return _ValueWhileFaulted; }
			set { _ValueWhileFaulted = value; }
		}

		public T ValueWhileDelayed
		{
			get { return _ValueWhileDelayed; }
			set { _ValueWhileDelayed = value; }
		}

		public NewAsyncValueBase(bool isAutoLoading)
		{
			_IsAutoLoading = isAutoLoading;
		}
		private Task<string> FormatValue()
        {
            if (_FormatValue != null){
                return _FormatValue(CurrentValue);} else if (CurrentValue == null){
                return Task.FromResult("");} else {
                return Task.FromResult(CurrentValue.ToString());}
        }
        public NewAsyncValueBase(GetValueAsyncDelegate getValue)
        {
            _GetValue = getValue;
        }
        public NewAsyncValueBase(GetValueAsyncDelegate getValue, SetValueAsyncDelegate setValue, bool isAutoLoading = true, bool isAutoSaving = false)
        {
            _GetValue = getValue;
            _SetValue = setValue;
            _IsAutoLoading = isAutoLoading;
            IsAutoSaveEnabled = isAutoSaving;
        }

        public ValueStates ValueState
        {
            get { return _ValueState; }
        }

        public bool IsDirty
        {
            get { return ValueState == ValueStates.Dirty; }
        }

        private T _CurrentValue;
        /// <summary>
        /// The getter hides the stored value behind a placeholder in Waiting, Loading, Delayed and
        /// Faulty, but the setter always writes the field; a value stored during Loading becomes
        /// visible once the state turns Ready.
        /// </summary>
        private T CurrentValue
        {
            get
            {
                switch (ValueState)
                {
                    case ValueStates.Waiting:
                    case ValueStates.Loading:
                        return ValueWhileLoading;
                    case ValueStates.Delayed:
                        return ValueWhileDelayed;
                    case ValueStates.Faulty:
                        return ValueWhileFaulted;
                    default:
                        return _CurrentValue;
                }
            }
            set
            {
                _CurrentValue = value;
            }
        }
        public T Value
        {
            get
            {
                // _LoadNow switches to Loading before its first await, so this read returns the
                // loaded value only when the getter's task was already complete, otherwise
                // ValueWhileLoading.
                if (ValueState == ValueStates.Waiting && _IsAutoLoading)
                    _LoadNow();

                return CurrentValue;
            }
            set
            {
                // Writes the field directly; in Saving, CommitValueAsync reads it back through
                // CurrentValue's default branch.
                _UndoValue = _CurrentValue;
                _CurrentValue = value;

                if (IsAutoSaveEnabled)
                {
					// With auto-save on, the value is written right away; a failed commit leaves
					// the state Faulty.
					CommitValueAsync().ContinueWith(_SetValueDone);
                }
                else
                {
                    // The callback runs before the state turns Dirty, so it still sees the
                    // previous state.
                    if (_OnDirty != null)
						_OnDirty(this);
                    _State(ValueStates.Dirty);
                }
                _RefreshFormattedValue();
                RaiseValueChanged();
            }
        }

        /// <summary>
        /// Saving, Dirty and Ready all show the last formatted text; the other states show a fixed
        /// marker.
        /// </summary>
        private string MyFormattedValue
        {
            get
            {
                switch (ValueState)
                {
                    case ValueStates.Waiting:
                    case ValueStates.Loading:
                        return "#Lade";
                    case ValueStates.Delayed:
                        return "#Warte";
                    case ValueStates.Faulty:
                        return "#Fehler";
                    default:
                        return _FormattedValue;
                }
            }
        }
        public string FormattedValue
        {
            get
            {
                if (ValueState == ValueStates.Waiting && _IsAutoLoading)
                    _LoadNow();
                return MyFormattedValue;
            }
        }

        private string _FormattedValue = "";
        public Task<T> GetValueAsync()
        {
			return _GetValue();
        }

		/// <summary>
		/// Only faults are handled here, because a finished commit has already set Ready or Faulty
		/// itself; GetBaseException unwraps the AggregateException, e.g. the NullReferenceException
		/// when no setter exists.
		/// </summary>
		private void _SetValueDone(Task<ValueStates> obj)
        {
            if (obj.IsFaulted)
            {
                LastException = obj.Exception.GetBaseException();
                log.Warn(LastException, "Error while Saving Value");
                _State(ValueStates.Faulty);
            }
        }

        /// <summary>
        /// Async void, so the formatter's exceptions are logged here rather than left to surface
        /// from a void method.
        /// </summary>
        private async void _RefreshFormattedValue()
        {
            try
            {
                _FormattedValue = await FormatValue();
                RaisePropertyChanged("FormattedValue");
            }
            catch (Exception ex)
            {
                log.Warn(ex, "Error while Formatting Value");
            }
        }
        /// <summary>
        /// Fire-and-forget: the property getter that calls it does not wait for the load.
        /// </summary>
        private async void _LoadNow()
        {
            await LoadValueAsync();
        }
        /// <summary>
        /// Only a Dirty value can be undone; a value already committed by auto-save stays as it is.
        /// </summary>
        public void Undo()
        {
            if (IsDirty)
            {
                CurrentValue = _UndoValue;
                RaiseValueChanged();
                _State(ValueStates.Ready);
                _RefreshFormattedValue();
            }
        }

        /// <summary>
        /// The throw happens inside an async method, so callers receive a faulted task rather than
        /// a direct exception.
        /// </summary>
        public async Task<ValueStates> CommitValueAsync()
        {
            if (_SetValue == null)
                throw new NullReferenceException("No SetValueDelegate found");

            _State(ValueStates.Saving);
            // The lambda delays the ToString call until the logger needs the text.
            if (CurrentValue != null)
                log.Debug("Comitting Value {0}", () => new object[] { CurrentValue.ToString() });
            else
                log.Debug("Comitting Empty Value");
            if (await _SetValue(CurrentValue))
                _State(ValueStates.Ready);
            else
            {
                log.Warn("SetValueDelegate returned false");
                _State(ValueStates.Faulty);
            }
            return _ValueState;
        }

        private bool bAlreadyLoading = false;
        public Exception LastException = null;
        private static readonly LogService log = new LogService(LogManager.GetCurrentClassLogger());

        public async Task<ValueStates> LoadValueAsync()
        {
            try
            {
                // A second call during a load returns Loading at once instead of starting another
                // fetch.
                if (bAlreadyLoading)
                    return ValueStates.Loading;

                bAlreadyLoading = true;
                _State(ValueStates.Loading);
                CurrentValue = await _GetValue();
                // Ready is set before formatting because CurrentValue would still return
                // ValueWhileLoading in Loading, and the formatter would format the placeholder.
                _State(ValueStates.Ready);
                _FormattedValue = await FormatValue();
                RaiseValueChanged();
            }
            catch (Exception ex)
            {
                log.Warn(ex, "Error while Loading Value");
                LastException = ex;
                _State(ValueStates.Faulty);
            }
            // Reached after success and after a caught failure alike, so a later load can run.
            bAlreadyLoading = false;
            return _ValueState;
        }

        /// <summary>
        /// Polls every 50 ms and always waits at least one round, so an idle value returns after
        /// about 50 ms; with timeout 2000 it throws once a check finds more than 2000 ms elapsed.
        /// It never starts a load itself.
        /// </summary>
        public async Task WaitUntilLoaded(int timeout = 2000)
        {
            var sw = new Stopwatch();
            sw.Start();
            do
            {
                if (sw.ElapsedMilliseconds > timeout)
                    throw new TimeoutException("WaitUntilLoaded timed out");

                await Task.Delay(50);
            }
            while (bAlreadyLoading);
        }

        private void _State(ValueStates newState)
        {
            // Notifies only on a real change, so setting the same state twice raises nothing.
            if (newState != _ValueState)
            {
                _ValueState = newState;
                RaisePropertyChanged("ValueState");
                RaisePropertyChanged("IsDirty");
                RaisePropertyChanged("IsBusy");
            }
        }

        public bool IsBusy
        {
            get { return (_ValueState != ValueStates.Ready); }
        }

        private void RaiseValueChanged()
        {
            RaisePropertyChanged("Value");
            RaisePropertyChanged("FormattedValue");
        }
        public delegate Task<string> FormatterAsyncDelegate(T obj);
        public delegate Task<T> GetValueAsyncDelegate();
        public delegate Task<bool> SetValueAsyncDelegate(T obj);
        public delegate void OnDirtyDelegate(NewAsyncValueBase<T> obj);
        #endregion
    }
    /// <summary>
    /// Synchronous counterpart for plain values: no load states, only Value and its change
    /// notification.
    /// </summary>
    public class AsyncValueWrapper : ObservableObject, IAsyncValue<object>
    {
        private Func<object> _Getter;
        private Func<object, bool> _Setter;
        public AsyncValueWrapper(Func<object> getter, Func<object, bool> setter)
        {
            _Getter = getter;
            _Setter = setter;
        }
        public AsyncValueWrapper(Func<object> getter)
        {
            _Getter = getter;
        }

        public AsyncValueWrapper(object value)
        {
            _Value = value;
        }
        public AsyncValueWrapper() { }

        private object _Value;
        private static AsyncValueWrapper _Empty;

        /// <summary>
        /// One shared instance, created on first access; having neither getter nor setter, a value
        /// set on it is seen by every user of Empty.
        /// </summary>
        public static AsyncValueWrapper Empty
        {
            get
            {
                if (_Empty == null)
                    _Empty = new AsyncValueWrapper();

                return _Empty;
            }
        }

        public object Value
        {
            get
            {
                // A getter takes precedence, so with the getter-only constructor a set value is
                // stored in _Value but reads still come from the getter.
                if (_Getter != null)
                    return _Getter();
                else
                    return _Value;
            }
            set
            {
                // A setter takes the value and says whether it was accepted; without one the
                // value is kept here.
                if (_Setter != null)
                {
                    // A refused value raises no notification.
                    if (!_Setter(value))
                        return;
                }
                else
                    _Value = value;
                RaiseValueChanged();
            }
        }

        /// <summary>
        /// Tells bindings to read Value again, e.g. when the getter's source has changed.
        /// </summary>
        public void RaiseValueChanged()
        {
            RaisePropertyChanged("Value");
        }
    }
}
