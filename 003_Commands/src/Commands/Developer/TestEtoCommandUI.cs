/*
 * Hidden command that keeps prompting with a toggle between the Eto and legacy command UI until
 * the user presses Enter. Changing the toggle stores the choice in CommandPanels and shows a
 * restart message; while Eto is chosen, a Features option opens a flag dialog for command UI
 * features. On macOS, switching to legacy moves a Commands prompt location to Bottom.
 */
using Rhino;
using Rhino.Commands;
using Rhino.Input;
using Rhino.Input.Custom;
using Rhino.Runtime;
using Rhino.UI;
using Rhino.UI.Internal.DockBars.CommandBars;

namespace Commands.Commands.Developer
{
  [CommandStyle(Style.Hidden)]
  public class TestEtoCommandUI : Command
  {
    public override string EnglishName => nameof(TestEtoCommandUI);

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      GetOption getOption = new GetOption();
      getOption.SetCommandPrompt("Select Command Mode");
      getOption.AcceptNothing(true);

      GetResult result = GetResult.Cancel;
      // The toggle starts from the stored advanced setting, defaulting to true; false is shown as
      // "Legacy" and true as "Eto".
      OptionToggle useEtoOption = new OptionToggle(AdvancedSettings.Settings.GetBool(nameof(CommandPanels.UseEtoCommandUI), true), "Legacy", "Eto");

      // Workaround PromptLocation=Commands crash on Mac when switching from Eto to legacy command UI
      var oldLocation = CommandPanels.PromptLocation;

      while (result != GetResult.Nothing)
      {
        // Options are rebuilt on each pass because Features is offered only while the toggle reads
        // Eto.
        getOption.ClearCommandOptions();
        int indEto = getOption.AddOptionToggle("UseEto", ref useEtoOption);

        // The -1 keeps the Features branch from matching when that option was not added.
        int indFeat = -1;
        if (useEtoOption.CurrentValue)
          indFeat = getOption.AddOption("Features");

        // Enter with no option returns Nothing, which ends the loop with Success.
        result = getOption.Get();

        switch (result)
        {
          case GetResult.Cancel:
            return Result.Cancel;

          case GetResult.Option:
            if (getOption.OptionIndex() == indEto)
            {
              bool useEto = useEtoOption.CurrentValue;
              // The choice is stored at once, though the message says it takes effect after a
              // restart.
              CommandPanels.UseEtoCommandUI = useEto;

              Msg("Now using " + (useEto ? "Eto" : "Legacy") + " command UI. Restart Rhino to take effect.");

              if (HostUtils.RunningOnOSX)
              {
                // oldLocation is updated too, so this move happens at most once per run.
                if (!useEto && oldLocation == CommandPromptLocation.Commands)
                {
                  // Workaround PromptLocation=Commands crash on Mac when switching from Eto to legacy command UI
                  CommandPanels.PromptLocation = oldLocation = CommandPromptLocation.Bottom;
                }
              }
            }
            if (getOption.OptionIndex() == indFeat)
              CommandUI.FeatureSettings.SelectFlagsEnum("Toggle Command UI Features");
            break;
        }
      }

      return Result.Success;

      // Interactive runs get a message box; scripted runs write the message to the command line
      // instead.
      void Msg(string msg, Eto.Forms.MessageBoxType type = Eto.Forms.MessageBoxType.Warning)
      {
        if (mode == RunMode.Interactive)
        {
          Eto.Forms.MessageBox.Show(RhinoEtoApp.MainWindow, msg, type);
          return;
        }
        RhinoApp.WriteLine(msg);
      }
    }
  }
}
