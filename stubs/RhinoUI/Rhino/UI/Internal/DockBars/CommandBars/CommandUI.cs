// Stand-in for the host's Eto command bar (command UI). Which features its flags name is not known
// here, so the stand-in knows none: the dialog that toggles them lists no feature.
using Rhino.Commands;

namespace Rhino.UI.Internal.DockBars.CommandBars
{
  public static class CommandUI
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
}
