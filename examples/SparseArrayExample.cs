// 037, sparse arrays: a grid that holds only the cells set or read; a cell read before it is set
// is computed by the value provider and kept.
using System;
using System.Linq;
using GH_Util;

namespace Examples
{
  static class SparseArrayExample
  {
    public static void Run()
    {
      var grid = new GH_2DSparseArray<int> { ValueProvider = (x, y) => x * y };
      grid[1000, 2000] = 7;
      Console.WriteLine($"grid[1000, 2000] = {grid[1000, 2000]}");
      Console.WriteLine($"grid[3, 4] = {grid[3, 4]} (from the provider)");
      Console.WriteLine($"grid[5, 5] held: {grid.ContainsIndex(5, 5)}");
      grid.Remove(1000, 2000);
      Console.WriteLine("Cells held: " + string.Join(", ", grid.AllIndices().Select(c => $"({c.i}, {c.j})")));
    }
  }
}
