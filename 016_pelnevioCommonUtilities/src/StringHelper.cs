/*
 * Extension on any object: null and strings that are empty or whitespace only count as empty,
 * while every other non-null object, of any type, does not.
 */
using System;

namespace pelnevio.Common.Utilities
{
    public static class StringHelper
    {
        public static bool IsNullOrEmpty(this object s)
        {
            bool empty;
            if (s == null)
                empty = true;
            else if (s is string)
                empty = string.Compare(((string)s).Trim(), "", false) == 0;
            else
                empty = false;

            return empty;
        }
    }
}
