/*
 * Typed event data for a finished search, with a result list created on first read and no setter
 * to replace it.
 */
using System;
using System.Collections.Generic;

namespace pelnevio.Common.Utilities
{
    public class SearchCompletedEventArgs<T> : EventArgs
    {
        private List<SearchResult<T>> _Results;
        public ICollection<SearchResult<T>> Results
        {
            get
            {
                if (_Results == null)
                {
                    _Results = new List<SearchResult<T>>();
                }

                return _Results;
            }
        }

    }

}
