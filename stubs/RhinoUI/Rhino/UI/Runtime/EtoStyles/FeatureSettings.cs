// Stand-in for the host's Eto style feature flags. Which features the flags name is not known here,
// so the stand-in knows none: the dialog that toggles them lists no feature.
using Rhino.Commands;

namespace Rhino.UI.Runtime.EtoStyles
{
  public static class FeatureSettings
  {
    /// <summary>A dialog of check boxes, one per feature flag; Success when closed with OK, Cancel otherwise.</summary>
    public static Result SelectFlagsEnum(string title)
    {
      return Dialogs.ShowCheckListBox(title, title, new string[0], new bool[0]) == null ? Result.Cancel : Result.Success;
    }
  }
}
