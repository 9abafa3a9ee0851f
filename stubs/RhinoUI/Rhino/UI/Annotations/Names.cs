// Stand-in for the host's display names of annotation style settings.
using System.Collections.Generic;
using Rhino.DocObjects;

namespace Rhino.UI.Annotations
{
  public static class Names
  {
    public static Dictionary<DimensionStyle.AngleDisplayFormat, string> AngularUnitDescriptions { get; } = new Dictionary<DimensionStyle.AngleDisplayFormat, string>
    {
      { DimensionStyle.AngleDisplayFormat.DecimalDegrees, Localization.LocalizeString("Decimal degrees", 1) },
      { DimensionStyle.AngleDisplayFormat.DegMinSec, Localization.LocalizeString("Degrees minutes seconds", 2) },
      { DimensionStyle.AngleDisplayFormat.Radians, Localization.LocalizeString("Radians", 3) },
      { DimensionStyle.AngleDisplayFormat.Grads, Localization.LocalizeString("Grads", 4) },
    };

    public static Dictionary<TextVerticalAlignment, string> LeaderAttachStyleDescriptions { get; } = new Dictionary<TextVerticalAlignment, string>();

    public static Dictionary<DimensionStyle.MaskFrame, string> MaskFrames { get; } = new Dictionary<DimensionStyle.MaskFrame, string>
    {
      { DimensionStyle.MaskFrame.NoFrame, Localization.LocalizeString("None", 5) },
      { DimensionStyle.MaskFrame.RectFrame, Localization.LocalizeString("Rectangle", 6) },
      { DimensionStyle.MaskFrame.CapsuleFrame, Localization.LocalizeString("Capsule", 7) },
    };

    static Names()
    {
      // Every vertical alignment by its name, with spaces between the words.
      foreach (TextVerticalAlignment value in System.Enum.GetValues(typeof(TextVerticalAlignment)))
        LeaderAttachStyleDescriptions[value] = System.Text.RegularExpressions.Regex.Replace(value.ToString(), "(?<=[a-z])(?=[A-Z])", " ");
    }
  }
}
