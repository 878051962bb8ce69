/*
 * Reads values through a getter supplied by the caller and converts them to T. AddMember appends
 * member paths in order, and each ValN passes the Nth added path to the getter and converts the
 * result with Visual Basic's Conversions.ToGenericParameter. Reading ValN before N+1 paths have
 * been added throws ArgumentOutOfRangeException.
 */
using System;
using System.Collections.Generic;
using System.Linq.Expressions;
using Microsoft.VisualBasic.CompilerServices;

namespace pelnevio.Common.Utilities
{
    public class TypedValueWrapper<T>
    {
        private Func<string, object> _Getter;
        private List<string> _Paths;

        public TypedValueWrapper(Func<string, object> getter)
        {
            _Paths = new List<string>();
            this._Getter = getter;
        }

        public void AddMember(string memberName)
        {
            _Paths.Add(memberName);
        }

        /// <summary>
        /// For example, after AddMember("A") and AddMember("B"), Val0 calls the getter with "A" and
        /// Val1 calls it with "B".
        /// </summary>
        public T Val0 => Conversions.ToGenericParameter<T>(_Getter(_Paths[0]));

        public T Val1 => Conversions.ToGenericParameter<T>(_Getter(_Paths[1]));

        public T Val2 => Conversions.ToGenericParameter<T>(_Getter(_Paths[2]));

        public T Val3 => Conversions.ToGenericParameter<T>(_Getter(_Paths[3]));

        public T Val4 => Conversions.ToGenericParameter<T>(_Getter(_Paths[4]));

        public T Val5 => Conversions.ToGenericParameter<T>(_Getter(_Paths[5]));

        public T Val6 => Conversions.ToGenericParameter<T>(_Getter(_Paths[6]));

        public T Val7 => Conversions.ToGenericParameter<T>(_Getter(_Paths[7]));

        public T Val8 => Conversions.ToGenericParameter<T>(_Getter(_Paths[8]));

        public T Val9 => Conversions.ToGenericParameter<T>(_Getter(_Paths[9]));
    }
}
