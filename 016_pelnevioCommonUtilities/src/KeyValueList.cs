/*
 * A list of key-value pairs that keeps insertion order and allows duplicate keys. The two-argument
 * Add also lets collection initializers be used.
 */
using System.Collections.Generic;

namespace pelnevio.Common.Utilities
{
    public class KeyValueList<TKey, TValue> : List<KeyValuePair<TKey, TValue>>
    {
        public KeyValueList()
        {
        }
        public void Add(TKey key, TValue value)
        {
            Add(new KeyValuePair<TKey, TValue>(key, value));
        }
    }
}
