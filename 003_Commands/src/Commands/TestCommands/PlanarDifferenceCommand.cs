/*
 * Subtracts one planar surface or hatch from another. It prompts for the object to keep and then
 * the object to subtract, and reduces each to a one-face planar brep. It computes the difference
 * in a plane taken from the first face, deletes both inputs and adds the result with the first
 * object's attributes. When the first object is a hatch, the result is rebuilt as hatches from
 * each face's loop curves using that hatch's pattern.
 */
using System.Collections.Generic;
using Rhino;
using Rhino.Commands;
using Rhino.DocObjects;
using Rhino.Geometry;
using Rhino.Input;
using Rhino.Input.Custom;
using Rhino.UI;

namespace Commands.Commands.TestCommands
{
  public class PlanarDifferenceCommand : Command
  {
    public override string EnglishName => LOC.COMMANDNAME("PlanarDifference");

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      // The model tolerance is floored at RhinoMath.SqrtEpsilon so that a zero or tiny tolerance
      // still gives the boolean and the hatch builder a usable value.
      double tol = doc.ModelAbsoluteTolerance;
      if (tol < RhinoMath.SqrtEpsilon)
        tol = RhinoMath.SqrtEpsilon;

      Rhino.Input.Custom.GetObject go = new Rhino.Input.Custom.GetObject
      {
        SubObjectSelect = false
      };
      go.SetCommandPrompt(Localization.LocalizeString(@"Select coplanar surface or hatch to subtract from", 2005));
      go.GeometryFilter = Rhino.DocObjects.ObjectType.Surface | ObjectType.Hatch;
      go.AcceptNothing(true);
      GetResult res = go.Get();
      if (res == GetResult.Cancel)
        return Result.Cancel;
      // Pressing Enter is accepted, but it gives a result other than Object, so it ends the
      // command as cancelled, just like Escape.
      if (res != GetResult.Object)
        return Result.Cancel;

      Rhino.Input.Custom.GetObject go2 = new Rhino.Input.Custom.GetObject
      {
        SubObjectSelect = false,
        DeselectAllBeforePostSelect = false
      };
      go2.EnablePreSelect(false, true);
      go2.SetCommandPrompt(Localization.LocalizeString(@"Select coplanar surface or hatch to subtract", 2006));
      go2.GeometryFilter = Rhino.DocObjects.ObjectType.Surface | ObjectType.Hatch;
      go2.AcceptNothing(true);
      res = go2.Get();
      if (res == GetResult.Cancel)
        return Result.Cancel;
      if (res != GetResult.Object)
        return Result.Cancel;

      ObjectAttributes attr = go.Object(0).Object().Attributes;
      Hatch hatch = go.Object(0).Hatch();
      // Only the first object decides the output type; the second object's kind does not matter.
      bool subtractHatch = (null != hatch);

      Brep[] breps = new Brep[2];
      RhinoObject[] cutterObjs = new RhinoObject[2];

      ObjRef objref = go.Object(0);
      breps[0] = PlanarBooleanCommandHelper.GetPlanarObjectBrep(objref);
      if (null == breps[0])
        return Result.Nothing;
      // Each input must reduce to exactly one planar face; otherwise the command returns Nothing
      // and the document is untouched.
      if (breps[0].Faces.Count != 1)
        return Result.Nothing;
      if (!breps[0].Faces[0].IsPlanar())
        return Result.Nothing;
      cutterObjs[0] = objref.Object();
      breps[1] = null;
      ObjRef objref1 = go2.Object(0);
      breps[1] = PlanarBooleanCommandHelper.GetPlanarObjectBrep(objref1);
      if (null == breps[1])
        return Result.Nothing;
      if (breps[1].Faces.Count != 1)
        return Result.Nothing;
      if (!breps[1].Faces[0].IsPlanar())
        return Result.Nothing;
      cutterObjs[1] = objref1.Object();

      Plane plane;
      Surface srf = breps[0].Faces[0];
      // The plane passes through the first face at the middle of its u and v domains, using the
      // normal there. For domains of 0 to 10 it is evaluated at (5, 5); if evaluation fails, world
      // XY is used.
      double su = srf.Domain(0).Mid;
      double sv = srf.Domain(1).Mid;
      Vector3d normal = srf.NormalAt(su, sv);
      if (srf.Evaluate(su, sv, 0, out Point3d pt, out Vector3d[] derivSrfPt))
        plane = new Plane(pt, normal);
      else
        plane = Plane.WorldXY;

      Brep[] brepOut = Brep.CreatePlanarDifference(breps[0], breps[1], plane, tol);
      if (null == brepOut)
        return Result.Nothing;

      // Inputs are deleted only after a non-null difference, so a failed boolean leaves both in
      // place.
      for (int i = 0; i < cutterObjs.Length; i++)
        doc.Objects.Delete(cutterObjs[i]);

      if (subtractHatch)
      {
        for (int i = 0; i < brepOut.Length; i++)
        {
          foreach (BrepFace face in brepOut[i].Faces)
          {
            PlanarBooleanCommandHelper.GetFaceLoopCurves(doc, face, out List<Curve> curveout, tol);
            Hatch[] hatch_out = Hatch.Create(curveout, hatch.PatternIndex, hatch.PatternRotation, hatch.PatternScale, tol);
            int count = hatch_out.Length;
            for (int ii = 0; ii < count; ii++)
              doc.Objects.AddHatch(hatch_out[ii], attr);
          }
        }
      }
      else
      {
        for (int i = 0; i < brepOut.Length; i++)
          doc.Objects.Add(brepOut[i], attr);
      }

      doc.Views.Redraw();
      return Result.Success;
    }
  }
}
