/*
 * Hidden command that flips the document's meshing parameter style between Custom and Fast and
 * redraws. It then queues twenty UI callbacks, each showing a modal dialog that closes itself once
 * shown, and starts a 0.1 second timer whose tick shows a message box.
 */
using Eto.Forms;
using Rhino;
using Rhino.Commands;
using System;

namespace Commands.Commands.Developer
{
  [CommandStyle(Style.Hidden)]
  public class TestViewportWorkerThreadMessagePumpCrash : Rhino.Commands.Command
  {
    public override string EnglishName => nameof(TestViewportWorkerThreadMessagePumpCrash);

    /// <summary>
    /// The field keeps the timer on the command instance after RunCommand returns.
    /// </summary>
    UITimer timer;

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      // Custom switches to Fast, and any other style switches to Custom.
      if (doc.MeshingParameterStyle == Rhino.Geometry.MeshingParameterStyle.Custom)
        doc.MeshingParameterStyle = Rhino.Geometry.MeshingParameterStyle.Fast;
      else
        doc.MeshingParameterStyle = Rhino.Geometry.MeshingParameterStyle.Custom;

      doc.Views.Redraw();

      // The outer callback runs later on the UI thread and queues the twenty dialog callbacks.
      Application.Instance.AsyncInvoke(() =>
      {
        for (int i = 0; i < 20; i++)
        {
          Application.Instance.AsyncInvoke(() =>
          {
            var dlg = new Dialog { Content = "Hello!", ClientSize = new Eto.Drawing.Size(200, 200) };
            dlg.Shown += (sender, e) =>
            {
              // Closing is queued after Shown, so ShowModal returns once it runs; "Showing Dialog"
              // prints after the dialog has closed.
              Application.Instance.AsyncInvoke(() =>
                {
                  dlg.Close();
                  Console.WriteLine("Closed Dialog");
                });
            };
            dlg.ShowModal();

            Console.WriteLine("Showing Dialog");
          });
        }


      });

      timer = new UITimer();
      timer.Interval = 0.1;
      timer.Elapsed += (sender, e) =>
      {
        MessageBox.Show("All good?");
        // The timer is stopped only after the message box is dismissed.
        timer.Stop();
      };
      timer.Start();

      return Result.Success;
    }
  }
}
