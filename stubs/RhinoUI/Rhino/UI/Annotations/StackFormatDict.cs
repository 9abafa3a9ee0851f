// Stand-in for the host's display names of fraction stacking formats.
using System.Collections.Generic;
using Rhino.DocObjects;

namespace Rhino.UI.Annotations
{
  public static class StackFormatDict
  {
    public static Dictionary<DimensionStyle.StackDisplayFormat, string> DisplayFormats { get; } = new Dictionary<DimensionStyle.StackDisplayFormat, string>
    {
      { DimensionStyle.StackDisplayFormat.None, Localization.LocalizeString("Not stacked", 13) },
      { DimensionStyle.StackDisplayFormat.StackHorizontal, Localization.LocalizeString("Horizontal", 14) },
      { DimensionStyle.StackDisplayFormat.StackDiagonal, Localization.LocalizeString("Diagonal", 15) },
    };
  }
}
