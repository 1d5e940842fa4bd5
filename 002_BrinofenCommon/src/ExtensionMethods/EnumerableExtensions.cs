/*
 * LINQ-style helpers that run an action per item, total a TimeSpan projection and join items into
 * one separated string.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;

namespace Brinofen.Common.ExtensionMethods
{
    public static class EnumerableExtensions
    {
        /// <summary>
        /// Works exactly as it states, runs the specified action for each element in the collection
        /// </summary>
        public static void ForEach<T>(this IEnumerable<T> enumeration, Action<T> action)
        {
            foreach (T item in enumeration)
            {
                action(item);
            }
        }

        public static TimeSpan Sum<T>(this IEnumerable<T> enumerable, Func<T, TimeSpan> source)
        {
            // Sum here resolves to TimeSpanExtensions.Sum, so an empty sequence gives
            // TimeSpan.Zero.
            return enumerable.Select(source).Sum();
        }

        public static string SplitIds<T>(this IEnumerable<T> ids, string separator = ",")
        {
            var first = true;
            var builder = new StringBuilder();
            foreach (var id in ids)
            {
                // The flag puts the separator only between items: 1, 2, 3 gives "1,2,3", and an
                // empty sequence gives "". Null items are written as empty text.
                builder.AppendFormat("{0}{1}", first ? "" : separator, id);
                first = false;
            }
            return builder.ToString();
        }
    }
}
