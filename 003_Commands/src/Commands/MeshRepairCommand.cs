/*
 * Opens the Mesh Repair panel, or from a script lets the user show, hide or toggle it. The
 * constructor registers the panel type with the plug-in and sets the static Instance. Interactive
 * runs always open the panel, while scripted runs read the current visibility and pass it to the
 * option prompt.
 */
using System.Collections.Generic;
using Rhino;
using Rhino.Commands;
using Rhino.Display;
using Rhino.Geometry;
using Rhino.Input;
using Rhino.Input.Custom;
using Rhino.DocObjects;
using System;
using Rhino.UI;
using Rhino.Runtime;
using Rhino.Runtime.InteropWrappers;
using Rhino.Geometry.Collections;
using Commands.UI.MeshRepair;

namespace Commands.Commands
{
  [System.Runtime.InteropServices.Guid("6a248ed0-95c3-4d59-899b-9d9969d00392")]
  public class MeshRepairCommand : Command
  {
    public MeshRepairCommand()
    {
      Instance = this;
      Panels.RegisterPanel(this.PlugIn, typeof(MeshRepairPanel), Localization.LocalizeString("Mesh Repair", 709), null, Rhino.Resources.ResourceIds.Tabs_TabMeshRepairSvg);
    }

    /// <summary> Gets the one and only instance of this command. </summary>
    public static MeshRepairCommand Instance { get; private set; }

    public override string EnglishName => LOC.COMMANDNAME("MeshRepair");

    private Result RunCommandLine(bool bVisible)
    {
      var optionList = new List<LocalizeStringPair>(3) {
        Localization.LocalizeCommandOptionValue("Yes", 1213),
        Localization.LocalizeCommandOptionValue("No", 1214),
        Localization.LocalizeCommandOptionValue("Toggle", 1215)
      };

      // The list starts on Yes when the panel is visible and on No when it is hidden.
      int index = bVisible ? 0 : 1;
      GetOption go = new GetOption();
      go.SetCommandPrompt(Localization.LocalizeString("Choose Mesh Repair option", 710));
      go.AddOptionList(Localization.LocalizeCommandOptionName("Visible", 1212), optionList, index);

      // Only picking the option goes on; Enter or any other result returns Cancel without changing
      // the panel. Example: with the panel hidden and Toggle chosen, the else branch opens it.
      if (go.Get() == GetResult.Option)
      {
        var opt = go.Option();
        if (opt == null)
          return Result.Failure;

        index = opt.CurrentListOptionIndex;
        if (index == 0)
        {
          // Yes opens the panel only when hidden and No closes it only when visible, so repeating
          // the current state does nothing.
          if (!bVisible)
            Panels.OpenPanel(MeshRepairPanel.PanelId);
        }
        else if (1 == index)
        {
          if (bVisible)
            Panels.ClosePanel(MeshRepairPanel.PanelId);
        }
        else
        {
          if (bVisible)
            Panels.ClosePanel(MeshRepairPanel.PanelId);
          else
            Panels.OpenPanel(MeshRepairPanel.PanelId);
        }
      }
      else
        return Result.Cancel;

      return Result.Success;
    }

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      bool bVisible = Panels.IsPanelVisible(MeshRepairPanel.PanelId, true);

      if (mode == RunMode.Scripted)
        return RunCommandLine(bVisible);

      Panels.OpenPanel(MeshRepairPanel.PanelId);
      return Result.Success;
    }

  }
}
