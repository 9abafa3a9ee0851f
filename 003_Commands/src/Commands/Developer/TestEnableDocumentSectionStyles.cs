/*
 * Hidden command that sets the persisted EnableDocumentSectionStyles application flag to on, off
 * or the opposite of its current value, chosen from a single option prompt.
 */
using Rhino;
using Rhino.Commands;
using Rhino.UI;
using Rhino.Input.Custom;

namespace Commands.Commands.Developer
{
  [CommandStyle(Style.Hidden)]
  public class TestEnableDocumentSectionStyles : Command
  {
    public override string EnglishName => "TestEnableDocumentSectionStyles";

    protected override Result RunCommand(Rhino.RhinoDoc doc, RunMode mode)
    {
      GetOption go = new GetOption();

      go.SetCommandPrompt("Enable Document Section Styles");

      int iOn = go.AddOption(Localization.LocalizeString("On", 1796).ToString());
      int iOff = go.AddOption(Localization.LocalizeString("Off", 1797).ToString());
      int iMethodToggle = go.AddOption(Localization.LocalizeString("Toggle", 1799).ToString());

      go.Get();
      
      // A cancelled prompt returns here before the setting is read or written.
      if (go.CommandResult() != Result.Success)
        return go.CommandResult();

      // Read before any write so that Toggle can invert it; an unset key counts as false, so a
      // first Toggle stores true.
      bool currentValue = PersistentSettings.RhinoAppSettings.GetBool("EnableDocumentSectionStyles", false);

      // Only On and Off are matched by index, and every other option index falls through to the
      // Toggle branch.
      if (go.OptionIndex()==iOn)
        PersistentSettings.RhinoAppSettings.SetBool("EnableDocumentSectionStyles", true);
      else if (go.OptionIndex() == iOff)
        PersistentSettings.RhinoAppSettings.SetBool("EnableDocumentSectionStyles", false);
      else
        PersistentSettings.RhinoAppSettings.SetBool("EnableDocumentSectionStyles", !currentValue);

      return Result.Success;
    }
  }
}
