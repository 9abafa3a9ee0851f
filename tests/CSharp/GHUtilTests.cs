/*
 * Checks that GH_NaturalComparer sorts digit runs by value, placing item2 before item10 and item2a
 * after item2.
 */
using System.Collections.Generic;
using GH_Util;
using Xunit;

namespace Tests
{
  public class GHUtilTests
  {
    [Fact]
    public void NaturalSortOrdersNumbersByValue()
    {
      var names = new List<string> { "item10", "item2", "Item1", "item2a" };
      names.Sort(new GH_NaturalComparer());
      Assert.Equal(new[] { "Item1", "item2", "item2a", "item10" }, names);
    }
  }
}
