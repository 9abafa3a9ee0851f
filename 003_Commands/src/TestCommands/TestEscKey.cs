/*
 * Runs a 10000-step loop that yields to Rhino on each step and stops early when Escape is pressed.
 * A one-shot EscapeKeyPressed handler sets the flag that the loop checks. A progress meter
 * advances each step when one could be shown.
 */
#pragma warning disable CA1806 // Do not ignore method results

using System;
using Eto.Drawing;
using Eto.Forms;
using Rhino;
using Rhino.Commands;
using Rhino.DocObjects;
using Rhino.FileIO;
using Rhino.Geometry;
using Rhino.Input;
using Rhino.Input.Custom;
using Rhino.UI;
using Rhino.UI.ViewModels;

namespace Commands.TestCommands {
  [CommandStyle(Style.ScriptRunner)]
  public class TestEscKey : Rhino.Commands.Command
  {
    public override string EnglishName => "TestEscKey";

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      bool esc_pressed = false;

      // Assigned null first so the lambda can refer to itself and unsubscribe.
      EventHandler esc_pressed_handler = null;

      esc_pressed_handler = new EventHandler((s, e) =>
      {
        RhinoApp.EscapeKeyPressed -= esc_pressed_handler;
        esc_pressed = true;
        RhinoApp.WriteLine("Cancelled!!");
      });

      RhinoApp.EscapeKeyPressed += esc_pressed_handler;

      int i = 0;
      int i_max = 10000;
      bool show_meter = !RhinoApp.IsRunningHeadless && StatusBar.ShowProgressMeter(doc.RuntimeSerialNumber, 0, i_max, "Progress…", true, true) == 1;
      for (i = 0; i < i_max; i++)
      {
        if (show_meter)
          StatusBar.UpdateProgressMeter(doc.RuntimeSerialNumber, 1, false);
        // Yields so pending input, including the Escape key event, can be handled during the loop.
        RhinoApp.Wait();
        if (esc_pressed)
          break;
      }
      if (show_meter)
        StatusBar.HideProgressMeter(doc.RuntimeSerialNumber);
      // Also covers a loop that ends without Escape; removing a handler that is already gone does
      // nothing.
      RhinoApp.EscapeKeyPressed -= esc_pressed_handler;
      // i is 10000 after a full run, or the index of the step where Escape was seen.
      RhinoApp.WriteLine($"Done {i} steps");
      return Result.Success;
    }
  }
}
