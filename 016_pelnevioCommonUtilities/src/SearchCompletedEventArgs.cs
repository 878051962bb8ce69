/*
 * Event data for a finished search: the state it ended in and a result collection that is created
 * on first read.
 */
using System;
using System.Collections.Generic;

namespace pelnevio.Common.Utilities
{
    public class SearchCompletedEventArgs : EventArgs
    {
        public enum SearchStates
        {
            Completed,
            PartiallyCompleted,
            NotReady
        }

        public SearchStates SearchState;
        private ICollection<SearchResult> _Results;

        /// <summary>
        /// The getter creates an empty list when the collection is missing. Setting null and
        /// reading again therefore returns a new empty list, never null.
        /// </summary>
        public ICollection<SearchResult> Results
        {
            get
            {
                if (_Results == null)
                {
                    _Results = new List<SearchResult>();
                }

                return _Results;
            }

            set
            {
                _Results = value;
            }
        }
    }
}
