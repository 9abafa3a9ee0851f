using System;
using Commands.Commands.Calc.Views;
using Rhino;
using Rhino.Commands;
using Rhino.Input.Custom;
using Rhino.UI;

namespace Commands.Commands.Calc.Commands
{
  /// <summary>Dockable standard calculator (single memory, C/CE).</summary>
  public class CalcCommand : CalculatorCommandBase
  {
    const string LastModeKey = "LastMode";
    const string ScaleTextKey = "ScaleText";
    const string UseDocumentPrecisionKey = "UseDocumentPrecision";

    protected override CalculatorMode Mode
    {
      get { return CalculatorMode.Standard; }
    }

    public override string EnglishName
    {
      get { return LOC.COMMANDNAME("Calc"); }
    }

    // The live instance, so a calculator's manual Fix can clear UseDocumentPrecision.
    public static CalcCommand Instance { get; private set; }

    public CalcCommand()
    {
      // The most recently constructed command becomes Instance; views read their settings through
      // it.
      Instance = this;
    }

    public CalculatorMode LastMode
    {
      // A missing setting falls back to Standard.
      get { return (CalculatorMode)Settings.GetInteger(LastModeKey, (int)CalculatorMode.Standard); }
      set { Settings.SetInteger(LastModeKey, (int)value); }
    }

    // Whether the buttons and display scale up for a larger window.
    public bool ScaleText
    {
      // A missing setting means scaling is on.
      get { return Settings.GetBool(ScaleTextKey, true); }
      set { Settings.SetBool(ScaleTextKey, value); }
    }

    // Whether results round to the document's distance display precision; defaults on, and is
    // unchecked when a manual Fix departs from the document precision.
    public bool UseDocumentPrecision
    {
      get { return Settings.GetBool(UseDocumentPrecisionKey, true); }
      set { Settings.SetBool(UseDocumentPrecisionKey, value); }
    }
  }

  /// <summary>Dockable reverse-Polish-notation calculator.</summary>
  public class CalcRpnCommand : CalculatorCommandBase
  {
    protected override CalculatorMode Mode
    {
      get { return CalculatorMode.ReversePolish; }
    }

    public override string EnglishName
    {
      get { return LOC.COMMANDNAME("CalcRPN"); }
    }
  }

  /// <summary>
  /// The dialog-free command half shared by both calculators: show / hide / toggle their
  /// panel. Run interactively it opens the panel and forces this command's mode (so Calc and
  /// CalcRPN are each a one-click way to that mode); scripted, a command line option menu
  /// offers Show / Hide / Toggle, and showing also forces this command's mode.
  /// </summary>
  public abstract class CalculatorCommandBase : Command
  {
    protected abstract CalculatorMode Mode { get; }

    protected override Result RunCommand(RhinoDoc doc, RunMode runMode)
    {
      var guid = CalculatorPanel.PanelId;
      // Visibility is read before any change so the prompt and the Show, Hide and Toggle branches
      // act on the state as it was.
      var open = Panels.IsPanelVisible(guid);

      // Interactive: open the panel and force this command's mode.
      if (runMode == RunMode.Interactive)
      {
        // OpenPanel runs whether or not the panel is already visible, so an open panel is simply
        // switched to this mode.
        Panels.OpenPanel(guid);
        ForceMode();
        return Result.Success;
      }

      // Scripted: a dialog-free menu for the panel's visibility.
      var prompt = string.Format(
        open ? Localization.LocalizeString("{0} window is visible. New value", 0x103E) : Localization.LocalizeString("{0} window is hidden. New value", 0x103F),
        EnglishName);
      var go = new GetOption();
      go.SetCommandPrompt(prompt);
      int idxShow = go.AddOption(Localization.LocalizeString("Show", 0x1040));
      int idxHide = go.AddOption(Localization.LocalizeString("Hide", 0x1041));
      int idxToggle = go.AddOption(Localization.LocalizeString("Toggle", 0x1042));
      go.Get();
      // Cancel or any other non-success result is passed back unchanged.
      if (go.CommandResult() != Result.Success)
        return go.CommandResult();

      var option = go.Option();
      if (option == null)
        return Result.Failure;

      // Showing forces this command's mode — a user choice (Show / Toggle) needs the panel in
      // this mode, while a toggle-to-closed needs no forcing.
      if (option.Index == idxShow)
      {
        // Show on an already open panel still forces the mode.
        if (!open)
          Panels.OpenPanel(guid);
        ForceMode();
      }
      else if (option.Index == idxHide)
      {
        // Hide on an already hidden panel does nothing and still succeeds.
        if (open)
          Panels.ClosePanel(guid);
      }
      else if (option.Index == idxToggle)
      {
        if (open)
          Panels.ClosePanel(guid);
        else
        {
          Panels.OpenPanel(guid);
          ForceMode();
        }
      }
      return Result.Success;
    }

    // Switches the shown panel to this command's mode; does nothing when there is no panel.
    void ForceMode()
    {
      var panel = CalculatorPanel.Panel;
      // The panel may not exist yet even after OpenPanel, in which case the mode is not applied.
      if (panel == null)
        return;
      if (Mode == CalculatorMode.Standard)
        panel.ShowStandard();
      else
        panel.ShowRpn();
    }
  }
}
