/*
 * Maps types to values with optional inheritance: a lookup first tries an exact key, then any
 * registered base type or interface whose entry allows inheritance, returning null or default when
 * nothing matches.
 */
using System;
using System.Collections.Generic;
using System.Reflection;

namespace pelnevio.Common.Utilities
{
    public class TypeRegister<TValue>
    {
        private Dictionary<Type, ValueWrapper> _TypeRegister;

        public TypeRegister() {}

        /// <summary>
        /// Created on first access, so Count and lookups work on a fresh instance.
        /// </summary>
        private Dictionary<Type, ValueWrapper> Entries => _TypeRegister ?? (_TypeRegister = new Dictionary<Type, ValueWrapper>());

        public int Count => Entries.Count;

        public void Register(Type type, TValue value, bool allowInheritedType, params object[] staticParameters)
        {
            // Indexer assignment replaces an earlier entry for the same type instead of throwing.
            Entries[type] = new ValueWrapper(value, staticParameters){ AllowInheritance = allowInheritedType};
        }

        internal ValueWrapper GetEntry(Type type)
        {
            // First: Match types exactly
            foreach (var kvp in Entries)
            {
                if (kvp.Key.Equals(type))
                    return kvp.Value;
            }

            // Second: Match types which are allowed to be inherited
            foreach (var kvp2 in Entries)
            {
                if (kvp2.Key.IsAssignableFrom(type) && kvp2.Value.AllowInheritance)
                    return kvp2.Value;
            }

            return null;
        }

        public TValue GetValue(Type type)
        {
            var et = GetEntry(type);
            if (et != null)
                return et.Value;
            else return default;
        }


        internal class ValueWrapper
        {
            internal bool AllowInheritance = true;
            internal TValue Value;
            internal object[] StaticParameters;

            public ValueWrapper(TValue val, object[] staticParameters)
            {
                Value = val;
                StaticParameters = staticParameters;
            }
        }
    }
}
