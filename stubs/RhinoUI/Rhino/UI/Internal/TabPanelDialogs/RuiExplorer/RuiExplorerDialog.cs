// Stand-in for the host's toolbar file explorer: the loaded toolbar files, the toolbars and macros of the picked one,
// and "Save As" to write the picked file elsewhere.
using System.Linq;
using Eto.Forms;
using Rhino.UI.Internal.TabPanels;
using Rhino.UI.Internal.TabPanels.IO;

namespace Rhino.UI.Internal.TabPanelDialogs.RuiExplorer
{
  public class RuiExplorerDialog : Rhino.UI.Forms.CommandDialog
  {
    RuiExplorerDialog(UIInstance instance)
    {
      Title = "Toolbar Files";
      Instance = instance;
      Files = new ListBox { DataStore = RuiCache.GlobalInstance.Files.ToList() };
      ToolBars = new ListBox();
      Macros = new ListBox();
      SaveAsButton = new Button { Text = "Save As..." };
      Files.SelectedIndexChanged += (s, e) =>
      {
        var file = Files.SelectedValue as RuiFile;
        ToolBars.DataStore = file?.Toolbars.Select(t => new ToolBarController(file, t)).ToList();
        Macros.DataStore = file?.Macros.Select(m => new MacroController(file, m)).ToList();
      };
      SaveAsButton.Click += (s, e) => SaveAs(Files.SelectedValue as RuiFile);
      Content = new StackLayout { Items = { Files, SaveAsButton, ToolBars, Macros } };
    }

    public UIInstance Instance { get; }
    public ListBox Files { get; }
    public ListBox ToolBars { get; }
    public ListBox Macros { get; }
    public Button SaveAsButton { get; }

    public static RuiExplorerDialog OpenAt(UIInstance instance) { return new RuiExplorerDialog(instance); }

    void SaveAs(RuiFile file)
    {
      if (file == null)
        return;
      var dialog = new Eto.Forms.SaveFileDialog { Title = "Save Toolbar File As" };
      dialog.Filters.Add(new FileFilter("RUI file", "*.rui"));
      if (dialog.ShowDialog(this) != DialogResult.Ok)
        return;
      var fileName = dialog.FileName;
      if (!fileName.EndsWith(".rui", System.StringComparison.OrdinalIgnoreCase))
        fileName += ".rui";
      new ToolBarFileController(file).WriteRui(fileName);
      Instance?.History.Add("Save '" + file + "' as '" + fileName + "'");
    }
  }
}
