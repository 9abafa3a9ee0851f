/*
 * Shows a small topmost form while two background tasks run until the form closes: one keeps
 * loading an icon from a Rhino UI resource, and the other keeps invoking the UI thread to set a
 * label to "Woot" and a rising count.
 */
using Eto.Drawing;
using Eto.Forms;
using Rhino;
using Rhino.Commands;
using System.Threading.Tasks;

namespace Commands.Commands.Developer
{
  [CommandStyle(Style.Hidden)]
  public class TestXamarinMacCrash : Rhino.Commands.Command
  {
    public override string EnglishName => nameof(TestXamarinMacCrash);

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      var running = true;
      Task.Run(() =>
      {
        while (running)
        {
          var icon = Icon.FromResource("Rhino.UI.Resources.rhp_file@2x.png", typeof(Rhino.Resources.Assets).Assembly);
        }
      });

      var form = new Form();
      form.Topmost = true;
      form.ClientSize = new Size(200, 200);
      form.Closed += (sender, e) =>
      {
        // Clearing running ends both background loops.
        running = false;
      };
      var panel = new Panel();
      var label = new Label();
      panel.Content = label;

      var dl = new DynamicLayout();
      dl.Add("Testing...");
      dl.Add(panel);
      form.Content = dl;

      form.Show();
      var count = 0;
      Task.Run(() =>
      {
        while (running)
        {
          // Invoke blocks the worker until the UI thread has run the update, and count is
          // incremented inside that UI call.
          Application.Instance.Invoke(() => label.Text = "Woot " + count++);
        }
      });
      // The form is shown without a modal loop, so the command returns while the form and tasks
      // keep running.
      return Result.Success;
    }
  }
}
