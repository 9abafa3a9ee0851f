/*
 * Controls the web browser panel. Run interactively, it only opens the panel. Otherwise it shows
 * Navigate and Visible options in a loop until Enter is pressed. Navigate stores a trimmed address
 * in the shared WebBrowserViewModel instance and opens the panel if it is hidden. Visible opens,
 * closes or toggles the panel, and any other outcome cancels.
 */
using System;
using Rhino;
using Rhino.Commands;
using Rhino.Input;
using Rhino.Input.Custom;
using Rhino.UI;
using Rhino.UI.DialogPanels;

namespace Commands.Commands
{
  public class WebBrowserCommand : Command
  {
    public override string EnglishName => LOC.COMMANDNAME("WebBrowser");

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      // The panel is registered before its id is read or it is opened.
      WebBrowserPanel.Register();
      var panelId = WebBrowserPanel.PanelId;
      // if the run mode is interactive, just open the panel and return
      if (mode == RunMode.Interactive)
      {
        Panels.OpenPanel(panelId);
        return Result.Success;
      }

      var visible_options = new string[]
      {
        Localization.LocalizeString("Yes", 3406),
        Localization.LocalizeString("No", 3407),
        Localization.LocalizeString("Toggle", 3408)
      };

      int opt_visible;

      while (true)
      {
        var visible = Panels.IsPanelVisible(panelId);
        // The list default reflects the panel's current state: "Yes" (0) if visible, "No" (1)
        // otherwise.
        opt_visible = visible ? 0 : 1;

        // A new GetOption is built on each pass, so the default and the option indices match the
        // panel's current visibility.
        var go = new GetOption();

        go.SetCommandPrompt(Localization.LocalizeString("Choose web browser option", 3409));
        go.AcceptNothing(true);
        var opt_navigate_index = go.AddOption(Localization.LocalizeString("Navigate", 3410));
        var opt_visible_index = go.AddOptionList(Localization.LocalizeString("Visible", 3411), visible_options, opt_visible);

        var method = go.Get();

        if (method == GetResult.Option)
        {
          var option_result = go.Option();
          if (option_result == null)
            return Result.Failure;

          var index = option_result.Index;
          if (index == opt_navigate_index)
          {
            // get the web address into the global var
            GetString gs = new GetString();
            gs.SetCommandPrompt(Localization.LocalizeString("Web address or URL", 3412));
            gs.SetDefaultString(WebBrowserViewModel.Instance.Address);
            gs.Get();

            if (gs.CommandResult() != Result.Success)
              return gs.CommandResult();

            string url = gs.StringResult();
            url = url.Trim();
            // An address that is blank after trimming ends the command with Nothing and leaves the
            // stored address unchanged.
            if (String.IsNullOrEmpty(url))
              return Result.Nothing;

            WebBrowserViewModel.Instance.Address = url;
            // After a successful Navigate the loop prompts again.
            if (!visible) Panels.OpenPanel(panelId);
          }
          else if (index == opt_visible_index)
          {
            // Clamping to 0..Last keeps any list index inside the enum's range before it is cast.
            opt_visible = RhinoMath.Clamp(option_result.CurrentListOptionIndex, 0, (int) opt_visible_options.Last);
            switch ((opt_visible_options) opt_visible)
            {
              case opt_visible_options.OpenPanel:
                if (!visible) Panels.OpenPanel(panelId);
                break;
              case opt_visible_options.ClosePanel:
                if (visible) Panels.ClosePanel(panelId);
                break;
              case opt_visible_options.ToggleVisible:
                if (visible) Panels.ClosePanel(panelId);
                else Panels.OpenPanel(panelId);
                break;
            }
          }
          else
            return Result.Cancel;
        }
        else if (method == GetResult.Nothing)
          break; // user pressed Enter
        else
          return Result.Cancel;
      }
      return Result.Success;
    }

    /// <summary>
    /// The order must match visible_options: "Yes" maps to OpenPanel, "No" to ClosePanel and
    /// "Toggle" to ToggleVisible. Last is an alias used as the upper bound when clamping.
    /// </summary>
    private enum opt_visible_options
    {
      OpenPanel,
      ClosePanel,
      ToggleVisible,
      Last = ToggleVisible,
    };
  }
}
