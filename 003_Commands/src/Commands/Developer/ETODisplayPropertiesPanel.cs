/*
 * Opens or closes the display properties panel: interactive runs simply open it, while scripted
 * runs prompt for a Visible toggle seeded from the panel's current visibility and then open or
 * close the panel to match that answer.
 */
using Eto.Forms;
using Rhino;
using Rhino.Commands;
using Rhino.UI.DialogPanels;
using Rhino.UI.Forms;
using Rhino.Input;
using Rhino.Input.Custom;
using Rhino.UI;

namespace Commands.Commands.Developer
{
  public class ETODisplayPropertiesPanel : Rhino.Commands.Command
  {
    public override string EnglishName
    {
      get
      {
        // The command name depends on the native flag: when it returns true the command registers
        // as DisplayProperties, otherwise as EtoDisplayProperties.
        return UnsafeNativeMethods.RHC_EtoDisplayModes() ? LOC.COMMANDNAME("DisplayProperties") : LOC.COMMANDNAME("EtoDisplayProperties");
      }
    }

    protected override Result RunCommand(Rhino.RhinoDoc doc, Rhino.Commands.RunMode mode)
    {
      if (mode == RunMode.Interactive)
        Rhino.UI.Panels.OpenPanel(DisplayPropertiesPanel.PanelId);
      else
      {
        bool visible = Rhino.UI.Panels.IsPanelVisible(DisplayPropertiesPanel.PanelId);

        OptionToggle option_bool;
        GetOption go;
        int idx_visible;
        GetResult res;
        // Each pass rebuilds the toggle from the unchanged visible value; only Cancel, an option
        // click or Enter leaves the loop, and any other result prompts again.
        while (true)
        {
          option_bool = new OptionToggle(visible, Rhino.UI.Localization.LocalizeString("No", 3603), Rhino.UI.Localization.LocalizeString("Yes", 3602));
          go = new GetOption();
          go.AcceptNothing(true);
          go.SetCommandPrompt(Rhino.UI.Localization.LocalizeString("Enter display option", 3604));
          idx_visible = go.AddOptionToggle(Rhino.UI.Localization.LocalizeString("Visible", 3605), ref option_bool);
          res = go.Get();
          if (res == GetResult.Cancel)
            return Result.Cancel;
          if (res == GetResult.Option || res == GetResult.Nothing)
            break;
        }
        // Enter (Nothing) skips this, so visible keeps the panel's current state and the open or
        // close below just reapplies it.
        if ((res == GetResult.Option) && (go.OptionIndex() == idx_visible))
        {
          visible = option_bool.CurrentValue;
        }

        // The panel is opened when visible is true and closed when it is false.
        if (visible)
          Rhino.UI.Panels.OpenPanel(DisplayPropertiesPanel.PanelId);
        else
          Rhino.UI.Panels.ClosePanel(DisplayPropertiesPanel.PanelId);
      }

      return Result.Success;
    }
  }
}
