/*
 * A typed holder for one search result.
 */
using System.Runtime.CompilerServices;
using Microsoft.VisualBasic.CompilerServices;

namespace pelnevio.Common.Utilities
{
    public class SearchResult<T>
    {
        private T _ResultData;

        public T ResultData
        {
            get { return _ResultData; }
            set { _ResultData = value; }
        }

    }
}
