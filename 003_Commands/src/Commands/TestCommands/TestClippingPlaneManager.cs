/*
 * Registers the Clipping Plane manager panel and then opens, closes or toggles it. In interactive
 * mode the panel is simply opened. In scripted mode the command offers Hide, Show and Toggle
 * options, with a prompt that reports whether the panel is currently visible. The constructor
 * stores the command in a static Instance property so other code can reach it.
 */
using System;
using Commands.UI;
using Rhino;
using Rhino.Commands;
using Rhino.DocObjects;
using Rhino.Geometry;
using Rhino.Input;
using Rhino.Input.Custom;
using Rhino.UI;

namespace Commands.Commands.TestCommands
{
  [Rhino.Commands.CommandStyle(Rhino.Commands.Style.ScriptRunner)]
  public class TestClippingPlaneManager : Command
  {
    public TestClippingPlaneManager()
    {
      Instance = this;
    }

    public static TestClippingPlaneManager Instance { get; private set; }

    public override string EnglishName => "TestClippingPlaneManager";

    protected override Rhino.Commands.Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      // Registration runs on every call, before the panel id is used to open or query the panel.
      Panels.RegisterPanel(PlugIn, typeof(ClippingPlaneManagerPanel),
        Localization.LocalizeString("Clipping Planes", 2373),
        null, Rhino.Resources.ResourceIds.Tabs_TabClippingPlaneSvg);

      Guid panel_id = ClippingPlaneManagerPanel.PanelId;
      if (mode == RunMode.Interactive)
      {
        Panels.OpenPanel(panel_id);
        return Result.Success;
      }

      // Visibility is read once, before prompting. Toggle acts on this stored value rather than
      // re-reading the panel state.
      bool is_visible = Panels.IsPanelVisible(panel_id);
      string visible_str  = is_visible
        ? Localization.LocalizeString("Clipping Plane panel is visible. New value", 2374)
        : Localization.LocalizeString("Clipping Plane panel is hidden. New value", 2375);

      GetOption go = new GetOption();
      go.SetCommandPrompt(visible_str);
      int idxOptionHide = go.AddOption(Localization.LocalizeCommandOptionName("Hide", 2140));
      int idxOptionShow = go.AddOption(Localization.LocalizeCommandOptionName("Show", 2141));
      int idxOptionToggle = go.AddOption(Localization.LocalizeCommandOptionName("Toggle", 2142));
      go.Get();

      if (go.CommandResult() != Result.Success)
        return go.CommandResult();

      // If no option comes back after a successful get, the command reports Failure rather than
      // Success.
      CommandLineOption option = go.Option();
      if (option == null)
        return Result.Failure;

      int option_index = option.Index;

      if (option_index == idxOptionHide)
      {
        Panels.ClosePanel(panel_id);
      }
      else if (option_index == idxOptionShow)
      {
        Panels.OpenPanel(panel_id);
      }
      else if (option_index == idxOptionToggle)
      {
        if (is_visible)
          Panels.ClosePanel(panel_id);
        else
          Panels.OpenPanel(panel_id);
      }

      return Result.Success;
    }
  }
}
