namespace Commands.Commands.TabPanels;

using System;

using Rhino;
using Rhino.Commands;
using Rhino.UI;
using Rhino.UI.Internal.RuiIo;
using Rhino.UI.Internal.TabPanels.MenuEditor;

/// <summary>
/// Is the command object, as it must appear or be constructed by the .NET runtime system.
/// Used to create and register a command.
/// </summary>
public class MenusCommand : Command
{
  /// <inheritdoc />
  public override string EnglishName
  {
    // The name drops the "Command" suffix, so this registers as "Menus".
    get { return LOC.COMMANDNAME(nameof(MenusCommand).Replace("Command", "")); }
  }

  /// <inheritdoc />
  protected override Result RunCommand(RhinoDoc doc, RunMode mode)
  {
    // The editor always opens on the default RUI, whichever document is active.
    return RhinoMenuEditorPanel.Show(RuiDefaultRui.Id, RhinoEtoApp.MainWindow);
  }
}
