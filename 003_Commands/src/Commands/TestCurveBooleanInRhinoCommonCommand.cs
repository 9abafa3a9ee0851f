/*
 * Asks for two curves one at a time, then adds the boolean difference of the first curve with the
 * second, at model absolute tolerance, as selected curves. SelectInput holds the prompt logic and
 * returns the two references through out parameters; RunCommand continues only when it reports
 * Success.
 */
using Rhino;
using Rhino.Commands;
using Rhino.DocObjects;
using Rhino.Geometry;
using Rhino.Input.Custom;

namespace Commands.Commands
{
  [CommandStyle(Style.Hidden | Style.Transparent)]
  public class TestCurveBooleanInRhinoCommonCommand : Command
  {
    public override string EnglishName => "TestCurveBooleanInRhinoCommon";

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      var getResult = SelectInput(doc, out ObjRef curveRef0, out ObjRef curveRef1);
      if (getResult != Result.Success)
        return getResult;

      doc.Objects.UnselectAll();
      doc.Views.Redraw();

      var regions = Curve.CreateBooleanDifference(curveRef0.Curve(), curveRef1.Curve(), doc.ModelAbsoluteTolerance);
      foreach (var region in regions)
      {
        var id = doc.Objects.AddCurve(region);
        doc.Objects.Select(id);
      }
      
      doc.Views.Redraw();
      return getResult;
    }

    private Result SelectInput(RhinoDoc doc, out ObjRef curveRef0, out ObjRef curveRef1)
    {
      curveRef0 = null;
      curveRef1 = null;

      var count = 0;
      // One pass per curve; a failed or canceled pick returns at once and stops the loop.
      while (count < 2)
      {
        var go = new GetObject();
        // Pre-selection is off, so both curves must be picked at the prompt.
        go.EnablePreSelect(false, true);
        go.SubObjectSelect = true;
        if (count > 0)
        {
          // The second pick keeps the current selection and may choose reference objects; the
          // first pick excludes reference objects.
          go.DeselectAllBeforePostSelect = false;
          go.ReferenceObjectSelect = true;
        }
        else
        {
          go.ReferenceObjectSelect = false;
        }
        go.SetCommandPrompt(count > 0 ? "Pick second curve" : "Pick first curve");
        go.GeometryFilter = ObjectType.Curve;
        go.Get();

        var result = go.CommandResult();
        if (result != Result.Success)
          return result;

        Curve curve;
        if (count == 0)
        {
          curveRef0 = go.Object(0);
          // The first curve is unselected before the second prompt.
          curveRef0.Object().Select(false);
          curve = curveRef0.Curve();
        }
        else
        {
          curveRef1 = go.Object(0);
          curve = curveRef1.Curve();
        }

        // If the pick has no curve geometry, both references are cleared before returning.
        if (curve == null)
        {
          curveRef0 = null;
          curveRef1 = null;
          return go.CommandResult();
        }
        count++;
      }

      return Result.Success;
    }
  }
}
