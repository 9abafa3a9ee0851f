// Stand-in for the host's Eto build, whose stack layout items take a control and an expand flag.
using System.Collections.Generic;

namespace Rhino.UI
{
  public static class StackLayoutItemExtensions
  {
    public static void Add(this ICollection<Eto.Forms.StackLayoutItem> items, Eto.Forms.Control control, bool expand)
    {
      items.Add(new Eto.Forms.StackLayoutItem(control, expand));
    }
  }
}
