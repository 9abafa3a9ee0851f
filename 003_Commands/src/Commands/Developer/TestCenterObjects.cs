/*
 * Hidden command that moves the selected objects so that a bounding-box center lands on the active
 * construction plane origin or on the world origin. Objects are picked first. An option prompt
 * then repeats while the user flips the two toggles, until Enter. The toggles decide the target
 * point and whether one combined box or each object's own box is centered.
 */
using System.Linq;
using Rhino;
using Rhino.Commands;
using Rhino.UI;
using Rhino.Geometry;
using Rhino.Input;
using Rhino.DocObjects;
using Rhino.Input.Custom;

namespace Commands.Commands.Developer
{
	[CommandStyle(Style.Hidden)]
 public class TestCenterObjects : Command
 {
  public override string EnglishName => "TestCenterObjects";

  protected override Result RunCommand(RhinoDoc doc, RunMode mode)
  {
   // Yes centers on the active CPlane origin, and No uses the world origin instead.
   var optCPlane = new OptionToggle(true, "No", "Yes");
   // No moves the whole set by one shared vector, so the objects keep their relative positions;
   // Yes centers each object on its own box.
   var optPerObject = new OptionToggle(false, "No", "Yes");
   
   var go = new GetObject();
   go.SetCommandPrompt("Select Objects To Center");
   go.EnablePreSelect(true, true);
   go.EnablePressEnterWhenDonePrompt(true);
   go.AcceptNothing(false);
   go.GroupSelect = true;
   if (go.GetMultiple(1, 0) != GetResult.Object)
    return Result.Cancel;

   // User can press Enter at the object selection prompt without selecting objects in this sample,
   // so check for a valid list of objects and cancel the command when there are none.
   if (go.Objects() == null)
    return Result.Cancel;

   var getOption = new GetOption();
   getOption.SetCommandPrompt("Select Centering Method");
   getOption.AcceptNothing(true);
   getOption.AddOptionToggle("CPlane", ref optCPlane);
   getOption.AddOptionToggle("PerObject", ref optPerObject);

   // Clicking an option returns GetResult.Option and prompts again; Enter, allowed by
   // AcceptNothing, ends the loop.
   do
   {
    getOption.Get();
   }
   while (getOption.Result() == GetResult.Option);
   if (getOption.Result() == GetResult.Cancel)
    return Result.Cancel;
   
   var bbox = BoundingBox.Unset;

   var viewport = doc.Views.ActiveView.ActiveViewport;
   var cp = viewport.ConstructionPlane();
   var centerPoint = cp.Origin;
   if (!optCPlane.CurrentValue)
    centerPoint = Point3d.Origin;

   // Builds one box around all picked objects; for example, boxes spanning x 0..2 and 4..6 give a
   // center x of 3.
   foreach (var targetBox in go.Objects().Select(ro => ro.Geometry().GetBoundingBox(true)))
    bbox.Union(targetBox);
   
   foreach (var objRef in go.Objects())
   {
    // In per-object mode the union box is overwritten, so each object gets its own offset.
    if (optPerObject.CurrentValue)
      bbox = objRef.Geometry().GetBoundingBox(true);
    // The move is the target minus the box center; for example, a center of (3,1,0) moved to the
    // world origin gives (-3,-1,0).
    doc.Objects.Transform(objRef.ObjectId, Transform.Translation(new Vector3d(centerPoint - bbox.Center)), true);
   }
   
   doc.Views.Redraw();
   return Result.Success;
  }
 }
}
