/*
 * Holds the state of one timeline header: the begin and end dates it covers, whether it is cropped
 * on the left or right, and whether it lies within bounds. It is a plain property bag, and none of
 * the setters relates these values to each other, for example by checking that begin precedes end.
 */
using System;


namespace pelnevio.Common.Utilities
{
    public class TimelineHeaderInformation
    {
        private bool _IsCroppedLeft;
        private bool _IsCroppedRight;
        private bool _IsWithinBounds;

        private DateTime _HeaderBeginDate;
        private DateTime _HeaderEndDate;

        public TimelineHeaderInformation()
        {
            // Bool already defaults to false, so this only states the start state explicitly; both
            // dates start at DateTime.MinValue.
            IsWithinBounds = false;
        }

        public bool IsCroppedLeft
        {
            get
            {
                return _IsCroppedLeft;
            }

            set
            {
                _IsCroppedLeft = value;
            }
        }

        public bool IsCroppedRight
        {
            get
            {
                return _IsCroppedRight;
            }

            set
            {
                _IsCroppedRight = value;
            }
        }

        public bool IsWithinBounds
        {
            get
            {
                return _IsWithinBounds;
            }

            set
            {
                _IsWithinBounds = value;
            }
        }

        public DateTime HeaderBeginDate
        {
            get
            {
                return _HeaderBeginDate;
            }

            set
            {
                _HeaderBeginDate = value;
            }
        }

        public DateTime HeaderEndDate
        {
            get
            {
                return _HeaderEndDate;
            }

            set
            {
                _HeaderEndDate = value;
            }
        }
    }
}
