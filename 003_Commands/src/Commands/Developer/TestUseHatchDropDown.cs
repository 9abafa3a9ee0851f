/*
 * Hidden command that sets the persisted UseHatchDropDown application flag to true, false or its
 * opposite from a Show, Hide and Toggle prompt.
 */
using Rhino;
using Rhino.Commands;
using Rhino.UI;
using Rhino.Input.Custom;

namespace Commands.Commands.Developer
{
  [CommandStyle(Style.Hidden)]
  public class TestUseHatchDropDown : Command
  {
    public override string EnglishName => "TestUseHatchDropDown";

    protected override Result RunCommand(Rhino.RhinoDoc doc, RunMode mode)
    {
      GetOption go = new GetOption();

      go.SetCommandPrompt("Hatch Drop Down Method");

      int iOn = go.AddOption(Localization.LocalizeCommandOptionName("Show", 666));
      int iOff = go.AddOption(Localization.LocalizeCommandOptionName("Hide", 669));
      int iMethodToggle = go.AddOption(Localization.LocalizeCommandOptionName("Toggle", 670));

      go.Get();

      // A cancelled prompt returns here with the setting untouched.
      if (go.CommandResult() != Result.Success)
        return go.CommandResult();

      // An unset key counts as false, so Toggle then stores true.
      bool currentValue = PersistentSettings.RhinoAppSettings.GetBool("UseHatchDropDown", false);

      // Show stores true and Hide stores false, and any other option index inverts the current
      // value.
      if (go.OptionIndex() == iOn)
        PersistentSettings.RhinoAppSettings.SetBool("UseHatchDropDown", true);
      else if (go.OptionIndex() == iOff)
        PersistentSettings.RhinoAppSettings.SetBool("UseHatchDropDown", false);
      else
        PersistentSettings.RhinoAppSettings.SetBool("UseHatchDropDown", !currentValue);

      return Result.Success;
    }
  }
}
