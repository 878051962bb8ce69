/*
 * Wraps a string so that PropertyChanged for "Value" fires each time the setter runs, even when
 * the new string equals the old one. The event's add and remove accessors swap the handler
 * delegate in a compare-and-swap loop, so concurrent subscriptions do not lose handlers.
 */
using System.ComponentModel;

namespace pelnevio.Common.Utilities
{
    /// <summary>
    /// String implementing NotifyPropertyChanged
    /// </summary>
    /// <remarks>Needed for use in GalaSoft Messenger Messages</remarks>
	public class ObservableString : UniqueModelBase, INotifyPropertyChanged
	{
		private string _Value;

		public ObservableString()
		{
		}

		public ObservableString(string v)
		{
			// Sets the field directly, so construction raises no event.
			_Value = v;
		}

		public string Value
		{
			get
			{
				return _Value;
			}

			set
			{
				_Value = value;
				// Reading the delegate into a local first means a handler removed on another
				// thread between the null check and the call cannot cause a null dereference.
				var evt = PropertyChangedEvent;
				evt?.Invoke(this, new PropertyChangedEventArgs("Value"));
			}
		}

		private PropertyChangedEventHandler PropertyChangedEvent;
		public event PropertyChangedEventHandler PropertyChanged
		{
			add
			{
				PropertyChangedEventHandler currentEventValue = PropertyChangedEvent;
				PropertyChangedEventHandler previousEventValue;
				PropertyChangedEventHandler updatedEvent;
				do
				{
					previousEventValue = currentEventValue;
					updatedEvent = (PropertyChangedEventHandler)System.Delegate.Combine(previousEventValue, value);
					// If another thread changed the field in between, CompareExchange returns that
					// newer delegate, and the loop retries by combining onto it.
					currentEventValue = System.Threading.Interlocked.CompareExchange(ref PropertyChangedEvent, updatedEvent, previousEventValue);
				}
				while (!object.ReferenceEquals(currentEventValue, previousEventValue));
			}
			remove
			{
				PropertyChangedEventHandler currentEventValue = PropertyChangedEvent;
				PropertyChangedEventHandler previousEventValue;
				PropertyChangedEventHandler updatedEvent;
				do
				{
					previousEventValue = currentEventValue;
					updatedEvent = (PropertyChangedEventHandler)System.Delegate.Remove(previousEventValue, value);
					currentEventValue = System.Threading.Interlocked.CompareExchange(ref PropertyChangedEvent, updatedEvent, previousEventValue);
				}
				while (!object.ReferenceEquals(currentEventValue, previousEventValue));
			}
		}
	}
}
