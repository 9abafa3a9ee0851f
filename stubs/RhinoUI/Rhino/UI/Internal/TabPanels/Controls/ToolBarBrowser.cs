// Stand-in for the host's toolbar browser: a list of the toolbars of every loaded toolbar file to pick one from, or the
// same pick typed on the command line.
using System;
using System.Collections.Generic;
using System.Linq;
using Eto.Forms;
using Rhino.Commands;
using Rhino.UI.Internal.TabPanels.IO;

namespace Rhino.UI.Internal.TabPanels.Controls
{
  public class ToolBarBrowser : Rhino.UI.Forms.CommandDialog
  {
    ToolBarBrowser(string title, Guid fileId, Guid toolBarId)
    {
      Title = title;
      ToolBars = AllToolBars().ToList();
      List = new ListBox { DataStore = ToolBars };
      List.SelectedIndex = ToolBars.FindIndex(t => t.FileId == fileId && t.Id == toolBarId);
      Content = List;
    }

    public List<ToolBarController> ToolBars { get; }
    public ListBox List { get; }

    static IEnumerable<ToolBarController> AllToolBars()
    {
      return RuiCache.GlobalInstance.Files.SelectMany(f => f.Toolbars.Select(t => new ToolBarController(f, t)));
    }

    /// <summary>Shows the browser with the given toolbar picked; the toolbar picked on OK, else null.</summary>
    public static Result Show(Window owner, string title, Guid fileId, Guid toolBarId, out ToolBarController toolBar)
    {
      var dialog = new ToolBarBrowser(title, fileId, toolBarId);
      var rc = dialog.ShowModal(owner ?? RhinoEtoApp.MainWindow);
      toolBar = rc == Result.Success ? dialog.List.SelectedValue as ToolBarController : null;
      return rc;
    }

    /// <summary>Asks on the command line for a toolbar by "alias.name" or by name (case ignored).</summary>
    public static Result RunScript(RhinoDoc doc, out ToolBarController toolBar)
    {
      toolBar = null;
      var name = string.Empty;
      var rc = Rhino.Input.RhinoGet.GetString("Toolbar to show", false, ref name);
      if (rc != Result.Success)
        return rc;
      var all = AllToolBars().ToList();
      toolBar = all.FirstOrDefault(t => string.Equals(t.NameWithAlias, name, StringComparison.OrdinalIgnoreCase))
        ?? all.FirstOrDefault(t => string.Equals(t.ToolBar.Name.GetText(), name, StringComparison.OrdinalIgnoreCase));
      if (toolBar != null)
        return Result.Success;
      RhinoApp.WriteLine("Toolbar '{0}' not found.", name);
      return Result.Failure;
    }
  }
}
