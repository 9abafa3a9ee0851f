/*
 * Unions coplanar surfaces and hatches into planar regions and replaces the picked objects with
 * the result. RunCommand turns each picked object into a brep through
 * PlanarBooleanCommandHelper.GetPlanarObjectBrep and keeps the single-face planar ones. It passes
 * them to Brep.CreatePlanarUnion together with a plane taken from the first kept face. The
 * originals are deleted only after the union returns non-null. Results are added with the first
 * picked object's attributes: as hatches rebuilt from face loop curves when that object is a
 * hatch, and as breps otherwise.
 */
using Rhino.DocObjects;
using Rhino.Geometry;
using Rhino.Input;
using Rhino.Input.Custom;
using Rhino;
using System.Collections.Generic;

namespace Commands.Commands
{
  internal static class PlanarBooleanCommandHelper
  {
    /// <summary>
    /// Tries the object as a brep first and falls back to converting a hatch. Returns null when the
    /// reference has no geometry or is neither kind.
    /// </summary>
    internal static Rhino.Geometry.Brep GetPlanarObjectBrep(ObjRef objRef)
    {
      Rhino.Geometry.Brep brep = null;

      if (objRef.Geometry() != null)
      {
        brep = objRef.Brep();
        if (brep == null)
        {
          Hatch hatch = objRef.Hatch();
          if (hatch != null)
            brep = hatch.ToBrep();
        }
      }

      return brep;
    }

    /// <summary>
    /// Splits a face's loops into the outer boundary and the holes. A null face, or one that is not
    /// planar within tol, leaves outer null and inner empty. A loop that yields no 3-D curve is
    /// skipped.
    /// </summary>
    internal static void GetFaceLoopCurves(RhinoDoc doc, BrepFace face, out Curve outer, out List<Curve> inner, double tol)
    {
      outer = null;
      inner = new List<Curve>();

      if (face != null && face.IsPlanar(tol))
      {
        int count = face.Loops.Count;
        for (int i = 0; i < count; i++)
        {
          BrepLoop loop = face.Loops[i];
          if (loop != null)
          {
            Curve curve3d = loop.To3dCurve();
            if (curve3d != null)
            {
              if (loop.LoopType == BrepLoopType.Outer)
                outer = curve3d;
              else
                inner.Add(curve3d);
            }
          }
        }
      }
    }

    // Return all loop curves (outer + inner) of a planar face. No ordering.
    internal static void GetFaceLoopCurves(RhinoDoc doc, BrepFace face, out List<Curve> loops, double tol)
    {
      loops = new List<Curve>();

      // A null or non-planar face yields an empty list rather than null, so callers can pass the
      // result on without a null check.
      if (face != null && face.IsPlanar(tol))
      {
        int count = face.Loops.Count;
        for (int i = 0; i < count; i++)
        {
          BrepLoop loop = face.Loops[i];
          if (loop != null)
          {
            Curve curve3d = loop.To3dCurve();
            if (curve3d != null)
              loops.Add(curve3d);
          }
        }
      }
    }

  }

  public class PlanarUnionCommand : Rhino.Commands.Command
  {
    public override string EnglishName
    {
      get { return Rhino.UI.LOC.COMMANDNAME("PlanarUnion"); }
    }
    protected override Rhino.Commands.Result RunCommand(RhinoDoc doc, Rhino.Commands.RunMode mode)
    {
      // Clamps the model tolerance to at least RhinoMath.SqrtEpsilon, so a zero or tiny tolerance
      // never reaches the planarity and union calls.
      double tol = doc.ModelAbsoluteTolerance;
      if (tol < RhinoMath.SqrtEpsilon)
        tol = RhinoMath.SqrtEpsilon;

      var go = new GetObject
      {
        SubObjectSelect = false
      };
      go.SetCommandPrompt(Rhino.UI.Localization.LocalizeString("Select coplanar surfaces and hatches to union", 2043));
      go.GeometryFilter = ObjectType.Surface | ObjectType.Hatch;
      go.AcceptNothing(true);

      // Requires at least two objects, and a maximum of zero places no upper limit. With
      // AcceptNothing on, pressing Enter gives a result other than Object, which is turned into
      // Cancel below.
      var res = go.GetMultiple(2, 0);
      if (res == Rhino.Input.GetResult.Cancel)
        return Rhino.Commands.Result.Cancel;
      if (res != Rhino.Input.GetResult.Object)
        return Rhino.Commands.Result.Cancel;
      if (go.ObjectCount < 2)
        return Rhino.Commands.Result.Success;

      var breps = new List<Rhino.Geometry.Brep>(go.ObjectCount);
      var objsToDelete = new List<RhinoObject>(go.ObjectCount);

      // Attributes and hatch settings are taken from the first object picked, before the filter
      // below decides which objects take part.
      var first = go.Object(0).Object();
      var commonAttrs = first.Attributes;
      var firstHatch = go.Object(0).Hatch();
      bool firstIsHatch = firstHatch != null;

      for (int i = 0; i < go.ObjectCount; i++)
      {
        var objRef = go.Object(i);
        var brep = PlanarBooleanCommandHelper.GetPlanarObjectBrep(objRef);
        // Only breps with exactly one planar face take part; any other picked object is neither
        // unioned nor deleted.
        if (brep != null && brep.Faces.Count == 1 && brep.Faces[0].IsPlanar())
        {
          breps.Add(brep);
          objsToDelete.Add(objRef.Object());
        }
      }

      // With fewer than two usable breps there is nothing to union, so the command ends without
      // changing the document.
      if (breps.Count < 2)
        return Rhino.Commands.Result.Nothing;

      Point3d midPoint;
      Vector3d[] param;

      // The union plane sits at the parameter midpoint of the first face, using the normal there.
      // For example, a domain of [0, 10] by [0, 4] gives u = 5 and v = 2. If evaluation fails, the
      // world XY plane is used instead.
      var srf = (Surface)breps[0].Faces[0];
      double u = srf.Domain(0).Mid;
      double v = srf.Domain(1).Mid;
      var normal = srf.NormalAt(u, v);

      Rhino.Geometry.Plane plane;
      if (srf.Evaluate(u, v, 0, out midPoint, out param))
        plane = new Rhino.Geometry.Plane(midPoint, normal);
      else
        plane = Rhino.Geometry.Plane.WorldXY;

      var unionBreps = Rhino.Geometry.Brep.CreatePlanarUnion(breps, plane, tol);
      if (unionBreps == null)
        return Rhino.Commands.Result.Nothing;

      // Deletion happens only after a non-null union result, so a failed union leaves the
      // originals in place.
      for (int i = 0; i < objsToDelete.Count; i++)
        doc.Objects.Delete(objsToDelete[i]);

      // Each face of each result brep becomes hatches built from all its loop curves, using the
      // first hatch's pattern index, rotation and scale.
      if (firstIsHatch)
      {
        for (int i = 0; i < unionBreps.Length; i++)
        {
          foreach (var face in unionBreps[i].Faces)
          {
            List<Curve> curves;
            PlanarBooleanCommandHelper.GetFaceLoopCurves(doc, face, out curves, tol);
            var hatches = Rhino.Geometry.Hatch.Create(
              curves, firstHatch.PatternIndex, firstHatch.PatternRotation, firstHatch.PatternScale, tol);

            for (int j = 0; j < hatches.Length; j++)
              doc.Objects.AddHatch(hatches[j], commonAttrs);
          }
        }
      }
      else
      {
        // Non-hatch input keeps the union results as breps, sharing the first object's attributes.
        for (int i = 0; i < unionBreps.Length; i++)
          doc.Objects.Add(unionBreps[i], commonAttrs);
      }

      doc.Views.Redraw();
      return Rhino.Commands.Result.Success;
    }
  } // class PlanarUnionCommand
}
