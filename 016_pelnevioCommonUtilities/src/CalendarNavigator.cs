/*
 * Tracks a date window bounded by DateWindowMin and DateWindowMax, and turns bursts of changes to
 * it into a single NavigationChanged event. A change to either bound starts RaiseDelayed, which
 * checks again after a pause until both bounds have stopped changing, and then raises the event.
 * Starts that overlap a running check return at once because of the shared _Changing flag. The
 * pause is 50 ms until the first event, and 600 ms after it. Selections is built lazily from the
 * current week.
 */
namespace pelnevio.Common.Utilities
{
    using GalaSoft.MvvmLight;
    using System;
    using System.Threading.Tasks;

    public class CalendarNavigator : NavigatorBase
    {
        private const int INITIAL_DELAY = 50;
        private const int FOLLOWING_DELAY = 600;

        
        private NavigationChangedEventHandler NavigationChangedEvent;
        public event NavigationChangedEventHandler NavigationChanged
        {
            // Subscription is lock-free: the handler is combined with the current list, which is
            // swapped in only if no other thread has replaced it meanwhile; otherwise the step is
            // retried with the newer list.
            add
            {
                NavigationChangedEventHandler navigationChangedEvent = this.NavigationChangedEvent;
                NavigationChangedEventHandler comparand;
                do
                {
                    comparand = navigationChangedEvent;
                    var value2 = (NavigationChangedEventHandler)Delegate.Combine(comparand, value);
                    navigationChangedEvent =
                        System.Threading.Interlocked.CompareExchange(ref this.NavigationChangedEvent, value2, comparand);
                }
                while (navigationChangedEvent != comparand);
            }

            remove
            {
                NavigationChangedEventHandler navigationChangedEvent = this.NavigationChangedEvent;
                NavigationChangedEventHandler comparand;
                do
                {
                    comparand = navigationChangedEvent;
                    var value2 = (NavigationChangedEventHandler)Delegate.Remove(comparand, value);
                    navigationChangedEvent =
                        System.Threading.Interlocked.CompareExchange(ref this.NavigationChangedEvent, value2, comparand);
                }
                while (navigationChangedEvent != comparand);
            }
        }
        
        public delegate void NavigationChangedEventHandler(object source, EventArgs arg);

        private DateRanges _Selections;
        public DateRanges Selections
            {
            get
                {
                // Built on first read from the week that DateRanges.WeekFromDate gives for today
                // with Monday, keeping its begin date and moving its end date two days earlier.
                if (_Selections == null)
                    _Selections = new DateRanges(
                        DateRanges.WeekFromDate(DateTime.Now.Date, DayOfWeek.Monday).BeginDate,
                        DateRanges.WeekFromDate(DateTime.Now.Date, DayOfWeek.Monday).EndDate.AddDays(-2));

                return _Selections;
                }
            }



        private DateTime _DateWindowMax;
        public DateTime DateWindowMax
        {
            get { return _DateWindowMax; }
            set
            {
                if (Set(ref _DateWindowMax, value))
                {
                    _ = RaiseDelayed();
                }
            }
        }

        private bool _Changing;
        private int _Delay;
        /// <summary>
        /// Example: Min and Max are set within 50 ms. The second call returns at the flag check.
        /// The first call compares its snapshot after the pause, sees that Max has moved, and waits
        /// again. It raises the event once a whole pause passes with no change.
        /// </summary>
        private async Task RaiseDelayed()
        {
            if (_Changing) return;
            _Changing = true;
            do
            {
                var _dateWindowMin = DateWindowMin;
                var _dateWindowMax = DateWindowMax;
                await Task.Delay(_Delay);
                if (DateTime.Compare(_dateWindowMin, DateWindowMin) == 0 && DateTime.Compare(_dateWindowMax, DateWindowMax) == 0) _Changing = false;


            } while (_Changing);
            // Only the first settled burst uses the short delay; every later burst waits 600 ms.
            _Delay = FOLLOWING_DELAY;
            // The delegate is copied to a local, so the null check and the call use the same
            // delegate even if a handler is removed concurrently.
            var e = NavigationChangedEvent;
            e?.Invoke(this, default);
        }

        
        public CalendarNavigator()
        {
            _Changing = false;
            _Delay = INITIAL_DELAY;
            _Token = Guid.NewGuid().ToString();
        }

        private DateTime _DateWindowMin;
        public DateTime DateWindowMin
        {
            get { return _DateWindowMin; }
            set
            {
                if (Set(ref _DateWindowMin, value))
                {
                    _ = RaiseDelayed();
                }
            }
        }

        private string _Token;
    }
}
