namespace Commands.Commands.TabPanels;

using System;

using Rhino;
using Rhino.Commands;
using Rhino.UI;
using Rhino.UI.Forms;
using Rhino.UI.Internal.TabPanelDialogs.RuiExplorer;
using Rhino.UI.Internal.TabPanels;
using Rhino.UI.Internal.TabPanels.Controls;
using Rhino.UI.Internal.TabPanels.IO;

/// <summary>
/// Is the command object, as it must appear or be constructed by the .NET runtime system.
/// Used to create and register a command.
/// </summary>
public class MacrosCommand : Command
{
  /// <inheritdoc />
  public override string EnglishName
  {
    // The command name drops the "Command" suffix, so this registers as "Macros".
    get { return LOC.COMMANDNAME(nameof(MacrosCommand).Replace("Command", "")); }
  }

  /// <inheritdoc />
  protected override Result RunCommand(RhinoDoc doc, RunMode mode)
  {
    if (RhinoApp.IsRunningBatchMode)
    {
      RhinoApp.WriteLine(this.EnglishName + " needs a dialog, so it does nothing in a batch run.");
      return Result.Cancel;
    }

    // New toolbars use the explorer dialog, which also covers macros, instead of the macro
    // browser.
    if (ToolbarSettings.UseNewToolbars)
    {
      if (!UIInstance.TryGetNewOrExistingInstance(doc.RuntimeSerialNumber, out UIInstance instance))
      {
        NewToolBarTabPanelCollectionItem.InformCallum("You should be seeing the RUI Explorer, but you're not.");
        return Result.Failure;
      }
      return RuiExplorerDialog.OpenAt(instance).ShowModal(RhinoEtoApp.MainWindowForDocument(doc));
    }

    // The macros the user picks are thrown away; the browser is only shown for editing.
    return MacroBrowser.Show(null, Guid.Empty, Guid.Empty, false, true, out MacroController[] _);
  }
}
