/*
 * Holds one untyped search result and orders results by their data, falling back to a helper
 * comparison. Every comparison failure is treated as equal.
 */
using System;
using System.Runtime.CompilerServices;
using Microsoft.VisualBasic.CompilerServices;

namespace pelnevio.Common.Utilities
{
    public class SearchResult : IComparable<SearchResult>, IComparable
    {
        private object _ResultData;

        public object ResultData
        {
            get { return _ResultData; }
            // RuntimeHelpers.GetObjectValue stores a boxed value type as its own copy.
            set { _ResultData = RuntimeHelpers.GetObjectValue(value); }
        }
        /// <summary>
        /// An argument that is not a SearchResult becomes null, which CompareTo treats as equal and
        /// returns 0.
        /// </summary>
        public virtual int CompareToGeneric(object obj)
        {
            try
            {
                return CompareTo(obj as SearchResult);
            }
            catch (Exception ex)
            {
            }
            return 0;
        }
        int IComparable.CompareTo(object obj)
        {
            return this.CompareToGeneric(obj);
        }
        /// <summary>
        /// If both data objects are IComparable, their own comparison decides, so "apple" sorts
        /// before "banana". Otherwise Helpers.DefaultCompare decides. A null other, or any
        /// exception, such as an int compared with a string, gives 0.
        /// </summary>
        public int CompareTo(SearchResult other)
        {
            try
            {
                if (other == null) return 0;
                var obj = ResultData as IComparable;
                var other_obj = other.ResultData as IComparable;
                if (obj != null && other_obj != null) return obj.CompareTo(other_obj);
                return Helpers.DefaultCompare(RuntimeHelpers.GetObjectValue(ResultData), RuntimeHelpers.GetObjectValue(other.ResultData));
            }
            catch (Exception e)
            {
            }
            return 0;
        }


    }
}
