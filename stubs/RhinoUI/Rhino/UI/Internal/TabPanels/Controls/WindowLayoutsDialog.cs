// Stand-in for the host's window layouts dialog: the default and user layouts in a list; OK restores the chosen one.
using System.Linq;
using Eto.Forms;

namespace Rhino.UI.Internal.TabPanels.Controls
{
  public class WindowLayoutsDialog : Rhino.UI.Forms.CommandDialog
  {
    readonly ListBox m_list = new ListBox();

    WindowLayoutsDialog()
    {
      Title = "Window Layouts";
      foreach (var layout in WindowLayouts.Defaults.Values.Concat(WindowLayouts.Items.Values))
        m_list.Items.Add(new ListItem { Text = layout.Name, Key = layout.Id.ToString(), Tag = layout });
      Content = m_list;
    }

    /// <summary>Shows the dialog; with OK the selected layout is restored.</summary>
    public static Rhino.Commands.Result Show(RhinoDoc doc, Window parent)
    {
      var dialog = new WindowLayoutsDialog();
      var rc = dialog.ShowModal(parent ?? RhinoEtoApp.MainWindow);
      if (rc != Rhino.Commands.Result.Success)
        return rc;
      var chosen = (dialog.m_list.SelectedValue as ListItem)?.Tag as WindowLayout;
      if (chosen == null)
        return Rhino.Commands.Result.Nothing;
      return chosen.Restore(doc, parent, false) ? Rhino.Commands.Result.Success : Rhino.Commands.Result.Failure;
    }
  }
}
