/*
 * Reorders a collection by a parallel key sequence: both are copied to arrays and Array.Sort
 * orders the items by key. For example, items a, b, c with keys 3, 1, 2 give b, c, a.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace Commands.Commands
{
    internal static class ICollectionExtensions
    {
        public static IEnumerable<TSource> SortLike<TSource, TKey>(
            this ICollection<TSource> source,
            IEnumerable<TKey> sortOrder)
        {
            var sortedArray = sortOrder.ToArray();
            var itemsArray = source.ToArray();

            Array.Sort(sortedArray, itemsArray);

            return itemsArray;
        }
    }
}
