/*
 * Resets Rhino settings after asking whether to reset everything or only window positions.
 * Choosing All marks the settings so they are not written back, and either choice flags window
 * positions for reset. The need to restart is announced on the command line and, when interactive,
 * also in a message box.
 */
using Eto.Forms;
using Rhino;
using Rhino.Commands;
using Rhino.Input.Custom;
using Rhino.UI;

namespace Commands.Commands.TestCommands
{
  [CommandStyle(Style.Hidden)]
  public class RestSettingsCommand : Rhino.Commands.Command
  {
    public override string EnglishName => "TestResetSettings";

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      #pragma warning disable 618
      var settings = Rhino.PlugIns.PlugIn.GetPluginSettings(RhinoApp.CurrentRhinoId, false);
      #pragma warning restore 618

      // Without the application settings object there is nothing to reset, so the command fails
      // before prompting.
      if (settings == null)
      {
        var message = Localization.LocalizeString("Could not access Rhino settings", 3);
        RhinoApp.WriteLine(message);
        return Rhino.Commands.Result.Failure;
      }

      const string optionAll            = "All";
      const string optionWindowPosition = "WindowPositions";

      var getter = new GetOption();
      var all    = getter.AddOption(Localization.LocalizeCommandOptionName(optionAll, 6));
      getter.AddOption(Localization.LocalizeCommandOptionName(optionWindowPosition, 7));
      getter.AcceptNothing(false);
      getter.Get();

      // Escape or any other non-success result from the option prompt becomes the command's own
      // result.
      if (getter.CommandResult() != Rhino.Commands.Result.Success)
      {
        return getter.CommandResult();
      }

      if (getter.OptionIndex() == all)
      {
        settings.ResettingDontWrite = true;
      }

      UnsafeNativeMethods.CRhCommandsCallbacks_SetResetWindowPositions(true);
      var messageResetNotice = Localization.LocalizeString("You must restart Rhino for this change to take effect", 5);
      RhinoApp.WriteLine(messageResetNotice);

      if (mode == RunMode.Interactive)
      {
        MessageBox.Show(messageResetNotice, LocalName, MessageBoxButtons.OK);
      }
      return Rhino.Commands.Result.Success;
    }
  }
}
