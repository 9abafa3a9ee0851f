// Stand-in for the host's display names of dimension text locations.
using System.Collections.Generic;
using Rhino.DocObjects;

namespace Rhino.UI.Annotations
{
  public static class TextLocationDict
  {
    public static Dictionary<DimensionStyle.TextLocation, string> Location { get; } = new Dictionary<DimensionStyle.TextLocation, string>
    {
      { DimensionStyle.TextLocation.AboveDimLine, Localization.LocalizeString("Above line", 8) },
      { DimensionStyle.TextLocation.InDimLine, Localization.LocalizeString("In line", 9) },
      { DimensionStyle.TextLocation.BelowDimLine, Localization.LocalizeString("Below line", 10) },
      { DimensionStyle.TextLocation.HorizontalToScreen, Localization.LocalizeString("Horizontal to view", 11) },
      { DimensionStyle.TextLocation.InLine, Localization.LocalizeString("Inline", 12) },
    };
  }
}
