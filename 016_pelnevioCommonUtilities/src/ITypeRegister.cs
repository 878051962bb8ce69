/*
 * A string-to-Type dictionary with an extra Register method that takes a type and a string.
 */
using System;
using System.Collections.Generic;

namespace pelnevio.Common.Utilities
{
    public interface ITypeRegister : IDictionary<string, Type>
    {
        void Register(Type type, string s);
    }
}
