/*
 * Opens a modeless Eto form whose constructor creates and enables a display conduit. Before
 * objects are drawn, the conduit draws a circle of radius 1 at the world origin. The form keeps
 * the conduit in a field, and RunCommand returns as soon as the form is shown.
 */
using Eto.Forms;
using Rhino.Commands;
using Rhino.Display;
using Rhino.Geometry;

namespace Commands.Commands.Developer
{
  [CommandStyle(Style.ScriptRunner)]
  public class TestEtoFormWithConduit : Rhino.Commands.Command
  {
    public override string EnglishName => "TestEtoFormWithConduit";

    private class TestDisplayConduit : DisplayConduit
    {
      protected override void PreDrawObject(DrawObjectEventArgs e)
      {
        // new System.Drawing.Color() is the struct's default value, with all four components zero.
        e.Display.DrawCircle(new Circle(Point3d.Origin, 1), new System.Drawing.Color());
      }
    }

    private class ConduitForm : Form
    {
      TestDisplayConduit m_conduit;
      public ConduitForm()
      {
        m_conduit = new TestDisplayConduit
        {
          Enabled = true
        };
      }
    }

    protected override Result RunCommand(Rhino.RhinoDoc doc, RunMode mode)
    {
      ConduitForm form = new ConduitForm();
      form.Show();
      return Result.Success;
    }
  }
}
