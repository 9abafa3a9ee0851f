/*
 * Lets the user pick any single object, sets that object's clipping plane label style to Above,
 * and redraws the views so the change shows.
 */
using Rhino.Commands;
using Rhino.DocObjects;
using Rhino.Display;
using Rhino.Geometry;
using Rhino.Input;
using Rhino.Input.Custom;
using Rhino;

namespace Commands.Commands.Developer
{
[CommandStyle(Style.ScriptRunner)]
  public class TestClippingPlaneLabel : Command
  {
    public override string EnglishName { get { return "TestClippingPlaneLabel"; } }
    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      ObjRef obj_ref;
      var rc = RhinoGet.GetOneObject("pick object", false, ObjectType.AnyObject, out obj_ref);
      // A cancelled or failed pick returns that result unchanged, and the document is not
      // modified.
      if (rc != Result.Success)
        return rc;
      var rh_obj = obj_ref.Object();
      var attr = rh_obj.Attributes;
      attr.ClippingPlaneLabelStyle = SectionLabelStyle.Above;
      // The new style is only applied to the document object once CommitChanges runs.
      rh_obj.CommitChanges();
      doc.Views.Redraw();
      return Result.Success;
    }
  }
}
