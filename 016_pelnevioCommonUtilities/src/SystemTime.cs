/*
 * Shared observable clock for bindings: the first read of Current starts a loop that raises a
 * change notification for Current every second. When the local date has moved on, the loop also
 * refreshes Today and notifies for it. Instance lazily creates the shared object.
 */
using System;
using System.Threading.Tasks;
using GalaSoft.MvvmLight;

namespace pelnevio.Common.Utilities
{
    public class SystemTime : ObservableObject
    {
        private DateTime _Today;
        private static SystemTime _Instance;
        private bool _TimeRunning;

        public SystemTime()
        {
            _Today = DateTime.Now.Date;
        }


        public DateTime Current
        {
            get
            {
                // Only the first read starts the loop; _TimeRunning stays true afterwards, so
                // later reads just return the time.
                if (!_TimeRunning)
                    UpdateTime();
                return DateTime.Now;
            }
        }

        public DateTime Today => _Today;

        public static SystemTime Instance
        {
            get
            {
                if (_Instance is null)
                    _Instance = new SystemTime();
                return _Instance;
            }
        }


        private void UpdateTime()
        {
            UpdateTime(TimeSpan.FromSeconds(1));
        }

        private async void UpdateTime(TimeSpan interval)
        {
            _TimeRunning = true;

            while (_TimeRunning)
            {
                await Task.Delay(interval);
                RaisePropertyChanged(() => Current);
                // Crossing midnight, e.g. 23:59:59 to 00:00:00, changes the date and triggers the
                // Today update.
                if (DateTime.Compare(DateTime.Now.Date, _Today.Date) != 0)
                {
                    _Today = DateTime.Now.Date;
                    RaisePropertyChanged(() => Today);
                }
            }
        }
    }
}
