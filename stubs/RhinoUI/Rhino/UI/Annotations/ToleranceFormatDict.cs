// Stand-in for the host's display names of tolerance formats.
using System.Collections.Generic;
using Rhino.DocObjects;

namespace Rhino.UI.Annotations
{
  public static class ToleranceFormatDict
  {
    public static Dictionary<DimensionStyle.ToleranceDisplayFormat, string> Formats { get; } = new Dictionary<DimensionStyle.ToleranceDisplayFormat, string>
    {
      { DimensionStyle.ToleranceDisplayFormat.None, Localization.LocalizeString("None", 16) },
      { DimensionStyle.ToleranceDisplayFormat.Symmetrical, Localization.LocalizeString("Symmetrical", 17) },
      { DimensionStyle.ToleranceDisplayFormat.Deviation, Localization.LocalizeString("Deviation", 18) },
      { DimensionStyle.ToleranceDisplayFormat.Limits, Localization.LocalizeString("Limits", 19) },
    };
  }
}
