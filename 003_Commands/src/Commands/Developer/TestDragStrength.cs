/*
 * A test command class that records its most recently constructed instance in a static property,
 * and holds a command-line helper that asks whether the drag strength panel should be shown,
 * hidden or toggled and then opens or closes that panel.
 */
using System;
using Rhino;
using Rhino.Commands;
using Rhino.Input;
using Rhino.Input.Custom;
using Rhino.Geometry;
using Rhino.DocObjects;
using Rhino.UI;
using Rhino.Display;
using Rhino.Runtime;
using Rhino.FileIO;
using Rhino.Ui.Internal.DockBars;

namespace Commands.Commands.Developer
{
  [CommandStyle(Style.TestCommand)]
  public class TestDragStrength : Command
  {
    public override string EnglishName => "TestETODragStrength";

    public static TestDragStrength Instance { get; private set; }
    public TestDragStrength() => Instance = this;

    protected override Result RunCommand(Rhino.RhinoDoc doc, Rhino.Commands.RunMode mode)
    {
      return Rhino.Commands.Result.Success;
    }

    /// <summary>
    /// bVisible is the caller's view of the panel's current state; it feeds both the prompt text
    /// and the Toggle choice, since the panel itself is not queried here.
    /// </summary>
    private Rhino.Commands.Result RunCommandLine(bool bVisible)
    {
      // Create prompt string using current visibility
      string wnd_visible = Rhino.UI.Localization.LocalizeString("visible", 179);
      string wnd_hidden = Rhino.UI.Localization.LocalizeString("hidden", 180);
      // For example, with the English strings, bVisible true yields a prompt of the form "<command
      // name> window is visible. New value".
      string sVisible = (bVisible ? wnd_visible : wnd_hidden);
      string sPrompt = string.Format(Rhino.UI.Localization.LocalizeString("{0} window is {1}. New value", 178),
                                     Rhino.UI.Localization.LocalizeCommandName(EnglishName),
                                     sVisible);
      // Create command options
      GetOption go = new GetOption();
      go.SetCommandPrompt(sPrompt);
      int show = go.AddOption(Rhino.UI.Localization.LocalizeCommandOptionName("Show", 666));
      int hide = go.AddOption(Rhino.UI.Localization.LocalizeCommandOptionName("Hide", 669));
      int toggle = go.AddOption(Rhino.UI.Localization.LocalizeCommandOptionName("Toggle", 670));
      // Get user input and set visibility
      go.Get();
      // Cancel or any other unsuccessful get is passed straight back as the command result.
      if (go.CommandResult() != Rhino.Commands.Result.Success)
        return go.CommandResult();

      // The chosen option's index is matched against the three indexes returned by AddOption; an
      // index matching none of them reports Failure.
      CommandLineOption cmdOption = go.Option();
      if (cmdOption.Index == show)
      {
        Rhino.UI.Panels.OpenPanel(DragStrengthPanel.DockBarId);
      }
      else if (cmdOption.Index == hide)
      {
        Rhino.UI.Panels.ClosePanel(DragStrengthPanel.DockBarId);
      }
      else if (cmdOption.Index == toggle)
      {
        // Toggle inverts the passed-in state: true closes the panel, false opens it.
        if (bVisible)
          Rhino.UI.Panels.ClosePanel(DragStrengthPanel.DockBarId);
        else
          Rhino.UI.Panels.OpenPanel(DragStrengthPanel.DockBarId);
      }
      else
        return Rhino.Commands.Result.Failure;
      return Rhino.Commands.Result.Success;
    }
  }
}
