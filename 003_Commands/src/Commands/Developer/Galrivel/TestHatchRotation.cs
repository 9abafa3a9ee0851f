/*
 * Hidden command that lets the user pick one hatch and asks for a new pattern rotation in degrees,
 * offering the current rotation as the default. Only if the entered number differs does it replace
 * the hatch with a duplicate carrying the new rotation. History is copied during that replace. The
 * hatch stores its angle in radians, so the value is converted to degrees for the prompt and back
 * to radians for the duplicate.
 */
using System;
using Rhino;
using Rhino.Commands;
using Rhino.DocObjects;
using Rhino.Geometry;
using Rhino.Input;
using Rhino.Input.Custom;

namespace Commands.Commands.Developer.Galrivel
{
  [CommandStyle(Style.Hidden)]
  public class TestHatchRotation : Command
  {
    public override string EnglishName
    {
      get { return "TestHatchRotation"; }
    }

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      var gh = new GetObject();
      gh.SetCommandPrompt("Pick a hatch");
      gh.GeometryFilter = ObjectType.Hatch;
      gh.DisablePreSelect();
      gh.Get();
      if (gh.CommandResult() != Result.Success)
        return gh.CommandResult();

      if (gh.Result() != GetResult.Object)
        return Result.Failure;

      var objref = gh.Object(0);

      var hatch = objref.Hatch();
      var obj = gh.Object(0).Object();
      // The stored angle is in radians, so it is converted to degrees so the default matches what
      // the user types.
      var initRotation = RhinoMath.ToDegrees(hatch.PatternRotation);

      var getNumber = new GetNumber();
      getNumber.AcceptNothing(true);
      getNumber.SetCommandPrompt("Pattern rotation");
      getNumber.SetDefaultNumber(initRotation);
      getNumber.Get();
      if (getNumber.CommandResult() != Result.Success)
        return getNumber.CommandResult();

      if (getNumber.Result() != GetResult.Number)
        return Result.Failure;

      var rotation = getNumber.Number();
      // This is an exact floating comparison, so typing back the same degree value leaves the
      // document untouched.
      if (rotation != initRotation)
      {
        var newHatch = hatch.Duplicate() as Hatch;
        newHatch.PatternRotation = RhinoMath.ToRadians(rotation);

        // Needs to be set...
        obj.SetCopyHistoryOnReplace(true);
        doc.Objects.Replace(objref, newHatch);
        obj.SetCopyHistoryOnReplace(false);
      }

      doc.Views.Redraw();
      return Result.Success;
    }

  }
}
