// Stand-in for the host's toolbar state window of a document: the loaded toolbar files and the toolbars shown.
using System.Linq;
using Eto.Forms;
using Rhino.UI.Internal.TabPanels;
using Rhino.UI.Internal.TabPanels.IO;

namespace Rhino.UI.Internal.TabPanelForms
{
  public class UIStateForm : Form
  {
    public UIStateForm(UIInstance instance)
    {
      Title = "Toolbar State";
      Instance = instance;
      Files = new ListBox { DataStore = RuiCache.GlobalInstance.Files.Select(f => f + " (" + f.FilePath + ")").ToList() };
      ShownToolBars = new ListBox { DataStore = instance.ShownToolBars.Select(t => t.NameWithAlias).ToList() };
      Content = new StackLayout { Items = { Files, ShownToolBars } };
    }

    public UIInstance Instance { get; }
    public ListBox Files { get; }
    public ListBox ShownToolBars { get; }
  }
}
