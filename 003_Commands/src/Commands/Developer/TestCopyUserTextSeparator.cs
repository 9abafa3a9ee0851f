/*
 * Lets the user choose whether the persisted UserTextCopySeparator setting is true, shown as
 * Comma, or false, shown as Tab. The prompt names the current choice. Comma and Tab set the value
 * directly, and the third option inverts it.
 */
using Rhino;
using Rhino.Commands;
using Rhino.UI;
using Rhino.Input.Custom;

namespace Commands.Commands.Developer
{
  [CommandStyle(Style.ScriptRunner)]
  public class TestCopyUserTextSeparator : Command
  {
    public override string EnglishName => "TestUserTextCopySeparator";
    
    protected override Result RunCommand(RhinoDoc doc, Rhino.Commands.RunMode mode)
    {
      // Get the existing setting
      bool currentSettings = Rhino.PersistentSettings.RhinoAppSettings.GetBool("UserTextCopySeparator", false);

      // With the setting absent or false the prompt shows Tab, and with true it shows Comma.
      var separator = Localization.LocalizeString("Tab", 2640);
      if (currentSettings)
      {
        separator = Localization.LocalizeString("Comma", 2641);
      }

      // Set up the prompt
      var go = new GetOption();
      go.SetCommandPrompt(string.Format(Localization.LocalizeString("Set User Text Copy Separator - ({0})", 2642), separator));

      // Set the options
      var optionComma = go.AddOption(Localization.LocalizeString("Comma", 2643));
      var optionTab = go.AddOption(Localization.LocalizeString("Tab", 2644));
      go.AddOption(Localization.LocalizeString("Toggle", 1799));
      
      // Run the command and get the result
      go.Get();

      // Check command result
      if (go.CommandResult() != Result.Success)
        return go.CommandResult();

      // The setting is read again after the prompt, and only the toggle branch uses this value.
      var setting = RhinoAppSettings.GetBool("UserTextCopySeparator", false);

      // Set the value based off the command result
      if (go.OptionIndex() == optionComma)
      {
        RhinoAppSettings.SetBool("UserTextCopySeparator", true);
      }
      else if (go.OptionIndex() == optionTab)
      {
        RhinoAppSettings.SetBool("UserTextCopySeparator", false);
      }
      else
      {
        // Only the Toggle option reaches this branch, so a stored true becomes false and the
        // reverse.
        RhinoAppSettings.SetBool("UserTextCopySeparator", !setting);
      }
      
      return Result.Success;
    }
  }
}
