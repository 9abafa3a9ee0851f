/*
 * Helpers that flatten several sequences into one and add a sequence's items to a hash set,
 * returning a count.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace Commands.Commands.Developer
{
  static class EnumerableEx
  {
    public static IEnumerable<T> Concat<T>(params IEnumerable<T>[] l) => l.SelectMany(x => x);

    public static UInt32 AddRange<T>(this HashSet<T> set, IEnumerable<T> items)
    {
      var addCount = 0u;
      foreach(var item in items)
      {
        // The count includes every enumerated item, duplicates too, because Add's result is
        // ignored; adding {1,1} returns 2.
        set.Add(item);
        addCount++;
      }

      return addCount;
    }
  }
}
