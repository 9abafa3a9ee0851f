// Stand-in for the host's Eto command bar (command UI). Its feature flags are toggled in the same
// dialog as the Eto style features (Rhino.UI.Runtime.EtoStyles.FeatureSettings).
using Rhino.Commands;

namespace Rhino.UI.Internal.DockBars.CommandBars
{
  public static class CommandUI
  {
    public static class FeatureSettings
    {
      /// <summary>A dialog of check boxes, one per feature flag; Success when closed with OK, Cancel otherwise.</summary>
      public static Result SelectFlagsEnum(string title) { return Runtime.EtoStyles.FeatureSettings.SelectFlagsEnum(title); }
    }
  }
}
