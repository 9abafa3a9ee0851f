using Rhino;
using Rhino.Commands;
using Rhino.DocObjects;
using Rhino.Geometry;
using Rhino.Input;
using Rhino.Input.Custom;
using Rhino.Display;

namespace Commands.Commands.Developer
{
  [CommandStyle(Style.ScriptRunner)]
  public class TestParallelReflected : Command
  {
    public override string EnglishName
    {
      get { return "TestParallelReflected"; }
    }

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      // The active view and viewport are used directly.
      RhinoViewport vp = doc.Views.ActiveView.ActiveViewport;
      using (ViewInfo vi = new ViewInfo(vp))
      {
        // The projection change is made on the ViewInfo built from the viewport, then set back on
        // the viewport before the ViewInfo is disposed when the block ends.
        vi.Viewport.ChangeToParallelReflectedProjection();
        vp.SetViewProjection(vi.Viewport, true);
      }

      doc.Views.Redraw();

      return Result.Success;
    }
  }
}
