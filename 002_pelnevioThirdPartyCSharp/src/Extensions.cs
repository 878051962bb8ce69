using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;

namespace pelnevio.ThirdParty.CSharp
{
    public static class EnumerableExtensions
    {
        /// <summary>
        /// Splits a sequence into consecutive chunks of at most size items (the last one may be shorter).
        /// </summary>
        public static IEnumerable<IEnumerable<T>> Partition<T>(this IEnumerable<T> source, int size)
        {
            if (size < 1) throw new ArgumentOutOfRangeException(nameof(size));
            var chunk = new List<T>(size);
            foreach (var item in source)
            {
                chunk.Add(item);
                if (chunk.Count == size)
                {
                    yield return chunk;
                    chunk = new List<T>(size);
                }
            }
            if (chunk.Count > 0) yield return chunk;
        }
    }

    public static class TextExtensions
    {
        /// <summary>True when the text contains at least one of the values (ordinal match).</summary>
        public static bool ContainsAny(this string text, params string[] values)
        {
            return values.Any(v => text.Contains(v));
        }
    }

    public static class ListExtensions
    {
        /// <summary>Adds the item under a lock on the list, for callbacks that run in parallel.</summary>
        public static Task AddToAsync<T>(this List<T> list, T item)
        {
            lock (list)
            {
                list.Add(item);
            }
            return Task.CompletedTask;
        }
    }
}
