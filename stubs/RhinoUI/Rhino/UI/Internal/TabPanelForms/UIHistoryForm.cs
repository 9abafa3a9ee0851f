// Stand-in for the host's toolbar history window of a document: what was done to its toolbars, oldest first.
using Eto.Forms;
using Rhino.UI.Internal.TabPanels;

namespace Rhino.UI.Internal.TabPanelForms
{
  public class UIHistoryForm : Form
  {
    UIHistoryForm(UIInstance instance)
    {
      Title = "Toolbar History";
      Instance = instance;
      Entries = new ListBox { DataStore = instance.History.ToArray() };
      Content = Entries;
    }

    public UIInstance Instance { get; }
    public ListBox Entries { get; }

    /// <summary>Opens the window at the screen point.</summary>
    public static UIHistoryForm Show(UIInstance instance, Eto.Drawing.Point location)
    {
      var form = new UIHistoryForm(instance) { Location = location };
      form.Show();
      return form;
    }
  }
}
