/*
 * Holds observable state for a busy display: its size, a header, content and footer, whether and
 * how progress is reported, and a countdown for a user choice. Every setter goes through
 * MvvmLight's Set, so PropertyChanged fires only when a value really changes. The interaction
 * members work as a pair. SetTimeoutObject counts CurrentTimer down from a number of seconds and
 * then falls back to a default choice. GetInteractionResultAsync polls until InteractionResult is
 * set, either by that fallback or by any other code that assigns it.
 */
using System;
using System.Runtime.CompilerServices;
using System.Threading.Tasks;
using GalaSoft.MvvmLight;

namespace pelnevio.Common.Utilities
{
    public class BusyViewBase : ObservableObject
    {
        public BusyViewBase()
        {
            // Size starts as NaN rather than zero, so an unassigned Height or Width can be told
            // apart from an explicit zero.
            _Height = double.NaN;
            _Width = double.NaN;
            _BusyHeader = null;
            _ReportsProgress = ProgressReporting.NoProgress;
        }

        private double _Height;
        public double Height
        {
            get
            {
                return _Height;
            }
            set
            {
                Set(ref _Height, value);
            }
        }

        private double _Width;
        public double Width
        {
            get
            {
                return _Width;
            }
            set
            {
                Set(ref _Width, value);
            }
        }


        private IconContent _BusyHeader;
        public IconContent BusyHeader
        {
            get
            {
                // The header is created on first read without raising PropertyChanged, so callers
                // can set IconName or Content on it without creating it first.
                if (_BusyHeader is null)
                {
                    _BusyHeader = new IconContent();
                }
                return _BusyHeader;
            }
            set
            {
                Set(ref _BusyHeader, value);
            }
        }

        public enum ProgressReporting
        {
            NoProgress=0,
            Indeterminate,
            Exact
        }


        private ProgressReporting _ReportsProgress;
        public ProgressReporting ReportsProgress
        {
            get { return _ReportsProgress; }
            set
            {
                // IsIndeterminate and IsReportingProgress have no fields of their own and are
                // derived from this value, so their changes are announced here. For example, Exact
                // gives false and true, and NoProgress gives true and false.
                if (Set(ref _ReportsProgress, value))
                {
                    RaisePropertyChanged(()=>IsIndeterminate);
                    RaisePropertyChanged(()=>IsReportingProgress);
                }
            }
        }

        private bool _IsBusy;
        public bool IsBusy
        {
            get { return _IsBusy; }
            set
            {
                Set(ref _IsBusy, value);
            }
        }

        public bool IsIndeterminate
        {
            get { return ReportsProgress != ProgressReporting.Exact; }
        }

        public bool IsReportingProgress
        {
            get { return ReportsProgress != ProgressReporting.NoProgress; }
        }

        private double _TotalProgress;
        public double TotalProgress
        {
            get
            {
                return _TotalProgress;
            }
            set
            {
                Set(ref _TotalProgress, value);
            }
        }

        private object _BusyContent;
        public object BusyContent
        {
            get { return _BusyContent; }
            set
            {
                Set(nameof(BusyContent), ref _BusyContent, value);
            }
        }

        private object _BusyFooter;
        public object BusyFooter
        {
            get { return _BusyFooter; }
            set
            {
                Set(nameof(BusyFooter), ref _BusyFooter, value);
            }
        }

        private double _MaxTimer;
        public double MaxTimer
        {
            get { return _MaxTimer; }
            set 
            { 
                Set(ref _MaxTimer, value);
            }
        }

        private double _CurrentTimer;
        public double CurrentTimer
        {
            get { return _CurrentTimer; }
            set {
                Set(ref _CurrentTimer, value);
            }
        }



        /// <summary>
        /// This method is async void, so the countdown cannot be awaited. Example: a timeout of 3
        /// gives CurrentTimer 3, 2, 1, 0 over about three seconds, and then defaultObject is stored
        /// if no choice was made; a timeout of 0 or less stores it at once. A choice made during a
        /// delay is noticed only when that second ends, and it is never overwritten.
        /// </summary>
        public async void SetTimeoutObject(InteractionChoices.InteractionChoice defaultObject, int timeout)
        {
            MaxTimer = timeout;
            CurrentTimer = MaxTimer;
            // Count down once per second until a choice is made or the time runs out
            while (CurrentTimer > 0 && InteractionResult is null)
            {
                await Task.Delay(1000);
                CurrentTimer--;
            }

            if (InteractionResult is null)
                InteractionResult = defaultObject;
        }


        private InteractionChoices.InteractionChoice _InteractionResult;
        public InteractionChoices.InteractionChoice InteractionResult
        {
            get { return _InteractionResult; }
            set
            {
                Set(ref _InteractionResult, value);
            }
        }

        /// <summary>
        /// Polls every 80 ms and never completes while InteractionResult stays null, so pair it
        /// with SetTimeoutObject and a non-null default when a result is required.
        /// </summary>
        public async Task<InteractionChoices.InteractionChoice> GetInteractionResultAsync()
        {
            while (InteractionResult is null)
            {
                await Task.Delay(80);
            }
            return InteractionResult;
        }
    }
}
