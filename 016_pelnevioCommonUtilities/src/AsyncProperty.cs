/*
 * Turns a task into an observable, read-only property that shows a default value until the task
 * finishes. The first read of Value attaches a continuation. When the task completes, the
 * continuation stores its result and raises a change notification for Value through Set. Reset
 * puts the default back and lets the next read attach a continuation again.
 */
using System.Threading.Tasks;
using System.Linq.Expressions;
using GalaSoft.MvvmLight;
using pelnevio.Common.Logging;
using NLog;

namespace pelnevio.Common.Utilities
{
	public class AsyncProperty<TValue> : ObservableObject
	{
		#region Konstruktor
		public AsyncProperty(Task<TValue> getValueTask, TValue defaultValue)
		{
            _Result = defaultValue;
            _GetValueTask = getValueTask;
			_DefaultValue = defaultValue;
		}
		public TValue Value
		{
			get
			{
                // Only the first read after construction or Reset attaches the continuation; later
                // reads return the cached _Result.
                if (_Init == 0)
                {
                    _Init = 1;
                    _GetValueTask.ContinueWith(ValueTaskCompleted);
                }
                return _Result;
			}
		}
		#endregion
		#region public methods
		public void Reset()
		{
			Set(() => Value, ref _Result, _DefaultValue);
			_Init = 0;
		}
		#endregion
		#region "private Felder"
		private Task<TValue> _GetValueTask;
		private TValue _DefaultValue;
		private TValue _Result = default(TValue);
        private int _Init = 0;
		#endregion
		private void ValueTaskCompleted(Task<TValue> obj)
		{
			// The continuation runs only after the task has finished, so Result does not block
			// here.
			Set(() => Value, ref _Result, obj.Result);
		}
	}

	public class AsyncProperty : AsyncProperty<object>
	{
        public AsyncProperty(Task<object> getValueTask) : base(getValueTask, null) { }
	}
}
