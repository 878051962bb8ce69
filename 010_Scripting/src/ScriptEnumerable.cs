/*
 * Extension methods, added to the V8 engine as a host type, that let script code iterate a .NET
 * sequence with a callback and take its first or last item. forEach copies the source to a list
 * before calling the action for each item; FirstItem and LastItem throw on an empty sequence.
 */
using System.Collections.Generic;
using System.Linq;

namespace Scripting
{
    public static class ScriptEnumerable
    {
        public static void forEach<T>(this IEnumerable<T> source, dynamic action)
        {

            source.ToList().ForEach(item => action(item));
        }

        public static T FirstItem<T>(this IEnumerable<T> source)
        {
            return source.First();
        }

        public static T LastItem<T>(this IEnumerable<T> source)
        {
            return source.Last();
        }


        public static void forEach<T>(this IList<T> source, dynamic action)
        {

            source.ToList().ForEach(item => action(item));
        }

        public static T FirstItem<T>(this IList<T> source)
        {
            return source.First();
        }

        public static T LastItem<T>(this IList<T> source)
        {
            return source.Last();
        }
    }
}
