/*
 * Subscribes once to RhinoView.EnableDrawingChanged and then writes the new drawing state to the
 * command line each time the event is raised. The static field holds the handler, so running the
 * command again adds no second subscription.
 */
using Rhino;
using Rhino.Commands;
using Rhino.Display;

namespace Commands.Commands.Developer
{
  [CommandStyle(Style.ScriptRunner)]
  public class TestBuzzy : Command
  {
    public override string EnglishName => "TestBuzzy";

    static System.EventHandler<ViewEnableDrawingEventArgs> g_enable_drawing_changed;

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      if (null == g_enable_drawing_changed)
        RhinoView.EnableDrawingChanged += (g_enable_drawing_changed = OnEnableDrawingChanged);
      return Result.Success;
    }

    private void OnEnableDrawingChanged(object sender, ViewEnableDrawingEventArgs e)
    {
      RhinoApp.WriteLine("RhinoView.EnableDrawing = {0}", e.DrawingEnabled);
    }
  }
}
