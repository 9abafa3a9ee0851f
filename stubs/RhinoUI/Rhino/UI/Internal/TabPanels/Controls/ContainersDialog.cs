// Stand-in for the host's containers dialog: a check box per container; OK shows and hides them as checked.
using Eto.Forms;

namespace Rhino.UI.Internal.TabPanels.Controls
{
  public class ContainersDialog : Rhino.UI.Forms.CommandDialog
  {
    ContainersDialog(CollectionsViewModel model)
    {
      Title = "Containers";
      DataContext = model;
      var layout = new StackLayout();
      foreach (var item in model.Items)
      {
        var box = new CheckBox { Text = item.Text, Checked = item.Visible };
        box.CheckedChanged += (s, e) => item.Visible = box.Checked == true;
        layout.Items.Add(box);
      }
      Content = layout;
    }

    public static Rhino.Commands.Result Show(RhinoDoc doc, Window parent)
    {
      var model = new CollectionsViewModel();
      var rc = new ContainersDialog(model).ShowModal(parent ?? RhinoEtoApp.MainWindow);
      if (rc == Rhino.Commands.Result.Success)
        model.Apply(doc);
      return rc;
    }
  }
}
