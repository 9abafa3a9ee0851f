/*
 * Hidden command that sets the persisted LinetypeUsage application setting to on, off or its
 * opposite from one prompt offering Show, Hide and Toggle.
 */
using Rhino;
using Rhino.Commands;
using Rhino.UI;
using Rhino.Input.Custom;

namespace Commands.Commands.Developer
{
  [CommandStyle(Style.Hidden)]
  public class TestLinetypeUsage : Command
  {
    public override string EnglishName => "TestLinetypeUsage";

    protected override Result RunCommand(Rhino.RhinoDoc doc, RunMode mode)
    {
      GetOption go = new GetOption();

      go.SetCommandPrompt("Linetype usage visibility");

      int iOn = go.AddOption(Localization.LocalizeCommandOptionName("Show", 666));
      int iOff = go.AddOption(Localization.LocalizeCommandOptionName("Hide", 669));
      int iMethodToggle = go.AddOption(Localization.LocalizeCommandOptionName("Toggle", 670));

      go.Get();

      // A cancelled prompt exits before the setting is read or written.
      if (go.CommandResult() != Result.Success)
        return go.CommandResult();

      // An unset key reads as false, so Toggle on a fresh setting stores true.
      bool currentValue = PersistentSettings.RhinoAppSettings.GetBool("LinetypeUsage", false);

      // Show maps to true and Hide to false; any other index is handled as Toggle.
      if (go.OptionIndex() == iOn)
        PersistentSettings.RhinoAppSettings.SetBool("LinetypeUsage", true);
      else if (go.OptionIndex() == iOff)
        PersistentSettings.RhinoAppSettings.SetBool("LinetypeUsage", false);
      else
        PersistentSettings.RhinoAppSettings.SetBool("LinetypeUsage", !currentValue);

      return Result.Success;
    }
  }
}
