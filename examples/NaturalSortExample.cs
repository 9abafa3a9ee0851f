// 037, natural sort: names with numbers in them, ordered by the numbers' values.
using System;
using System.Collections.Generic;
using GH_Util;

namespace Examples
{
  static class NaturalSortExample
  {
    public static void Run()
    {
      var names = new List<string> { "layer10", "layer2", "Layer1", "layer2b", "layer02a" };
      Console.WriteLine("Input:  " + string.Join(", ", names));
      names.Sort(new GH_NaturalComparer());
      Console.WriteLine("Sorted: " + string.Join(", ", names));
    }
  }
}
