using System;
using Microsoft.VisualBasic.CompilerServices;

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
                empty = string.Compare(Conversions.ToString(s).Trim(), "", false) == 0;
            else
                empty = false;

            return empty;
        }
    }
}
