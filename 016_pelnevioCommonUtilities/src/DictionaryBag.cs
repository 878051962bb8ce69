/*
 * A dictionary of HashSets used as a multimap; Add creates a key's set on first use and returns
 * that key's count of distinct values.
 */
using System.Collections.Generic;

namespace pelnevio.Common.Utilities
{
    public class DictionaryBag<TKey, TValue> : Dictionary<TKey, HashSet<TValue>>
    {
        public DictionaryBag() : base() { }

        public int Add(TKey key, TValue value)
        {
            if (!ContainsKey(key))
                Add(key, new HashSet<TValue>());
            this[key].Add(value);
            return this[key].Count;
        }
    }
}
