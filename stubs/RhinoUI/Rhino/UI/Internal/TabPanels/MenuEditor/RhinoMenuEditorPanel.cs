// Stand-in for the host's menu editor: the menus of a loaded toolbar file and the items of the picked menu.
using System;
using System.Linq;
using Eto.Forms;
using Rhino.Commands;
using Rhino.UI.Internal.TabPanels;
using Rhino.UI.Internal.TabPanels.IO;
using Rhino.UI.Internal.TabPanels.IO.Structures;

namespace Rhino.UI.Internal.TabPanels.MenuEditor
{
  public class RhinoMenuEditorPanel : Panel
  {
    RhinoMenuEditorPanel(RuiFile file)
    {
      File = file;
      Menus = new ListBox { DataStore = file.Menus.Select(m => m.Name.GetText()).ToList() };
      Items = new ListBox();
      Menus.SelectedIndexChanged += (s, e) =>
        Items.DataStore = Menus.SelectedIndex < 0 ? null : file.Menus[Menus.SelectedIndex].Items.Select(m => new MacroController(file, m)).ToList();
      Content = new StackLayout { Orientation = Orientation.Horizontal, Items = { Menus, Items } };
    }

    public RuiFile File { get; }
    public ListBox Menus { get; }
    public ListBox Items { get; }

    /// <summary>Opens the editor on the menus of the loaded file with the id; Failure when none is loaded.</summary>
    public static Result Show(Guid fileId, Window owner)
    {
      if (!RuiCache.GlobalInstance.TryGetRuiFile(fileId, out var file))
      {
        RhinoApp.WriteLine("No toolbar file with id {0} is loaded.", fileId);
        return Result.Failure;
      }
      using (var dialog = new Rhino.UI.Forms.CommandDialog { Title = "Menus - " + file, Content = new RhinoMenuEditorPanel(file) })
        return dialog.ShowModal(owner ?? RhinoEtoApp.MainWindow);
    }
  }
}
