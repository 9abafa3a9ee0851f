/*
 * Two commands refit geometry through native calls. Each first gathers input from
 * SurfaceRefittingCommandHelpers. Then it builds a sorted list of normalized knot parameters by
 * splitting every span in the chosen flow direction. The extension value is merged into that list.
 * Then it calls the native fitting routine. Whatever geometry comes back is added to the document.
 * TestFitTrim refits a single-face, single-loop brep along a picked edge. The nested
 * TestFitCurveToSurface fits a picked curve to a brep's first surface along a direction.
 */
using System.Collections.Generic;
using Rhino;
using Rhino.Commands;
using Rhino.Geometry;
using Rhino.Geometry.Collections;
using Rhino.Input;
using Rhino.Input.Custom;
using Rhino.Runtime;
using Rhino.Runtime.InteropWrappers;

namespace Commands.Commands
{
  public class TestFitTrim : Command
  {
    /// <summary>
    /// The command is invoked as TestRefitTrim, not by the class name.
    /// </summary>
    public override string EnglishName => "TestRefitTrim";

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      BrepFace srfToFit;
      BrepEdge edgeUsedForTrim;
      int insertKnots = 0;
      double extendLength = -1.0;

      // The helper supplies the edge and may overwrite the defaults; 0 knots and a negative length
      // skip both the knot and extension steps below.
      var rc = SurfaceRefittingCommandHelpers.PickFitTrimEdgeStuff(out edgeUsedForTrim, ref insertKnots, ref extendLength);
      if (rc != Result.Success)
        return rc;

      Brep brep = edgeUsedForTrim.Brep;
      int brep_face_count = brep.Faces.Count;
      // Only a brep with exactly one face is accepted, so face 0 is the face being refitted.
      if (1!= brep_face_count)
      {
        RhinoApp.WriteLine("RefitTrim failed.");
        return Result.Failure;
      }

      srfToFit = brep.Faces[0];
      int brep_loop_count = srfToFit.Loops.Count;
      // One loop means the face has only its outer boundary and no inner trims.
      if (1!= brep_loop_count)
      {
        RhinoApp.WriteLine("RefitTrim failed.");
        return Result.Failure;
      }

      List<double> extraKnots = new List<double>(0);
      if (0 != insertKnots)
      {
        // User may want to insert knots to improve accuracy of refit 
        bool bUV = SurfaceRefittingCommandHelpers.getEdgeUorVFlow(edgeUsedForTrim, srfToFit);
        var surface = srfToFit.DuplicateSurface();
        int dir = bUV ? 0 : 1;
        int spanCount = surface.SpanCount(dir);
        double[] spans = surface.GetSpanVector(dir);
        double t0 = spans[0];
        double t1 = spans[spanCount];
        // Knots are normalized over the whole domain and come out ascending. For example,
        // insertKnots = 1 with spans {0, 1, 2} gives midpoints 0.5 and 1.5, stored as 0.25 and
        // 0.75.
        for (int i = 0; i < spanCount; i++)
        {
          double span0 = spans[i];
          double span1 = spans[i + 1];
          for (int j = 0; j < insertKnots; j++)
          {
            // t lies strictly between 0 and 1, so the existing span ends are never added again.
            double t = (j + 1D) / (insertKnots + 1D);
            double knot = (1.0 - t) * span0 + t * span1;
            double t_new = (knot - t0) / (t1 - t0);
            extraKnots.Add(t_new);
          }
        }
      }

      // The value is inserted by value so the list stays ascending. For example, 0.5 goes between
      // 0.25 and 0.75 at index 1. Because every comparison is strict, a value equal to an existing
      // entry is not inserted.
      if (extendLength > 0.0)
      {
        int count = extraKnots.Count;
        if (0 == count)
        {
          extraKnots.Add(extendLength);
        }
        else if (extendLength < extraKnots[0])
        {
          extraKnots.Insert(0, extendLength);
        }
        else if (extendLength > extraKnots[count - 1])
        {
          extraKnots.Add(extendLength);
        }
        else
        {
          for (int i = 0; i < (count - 1); i++)
          {
            if (extendLength > extraKnots[i] && extendLength < extraKnots[i + 1])
            {
              extraKnots.Insert(i + 1, extendLength);
              break;
            }
          }
        }
      }

      // The knot list is copied into a native array. The native call fills simpleArrayBreps and
      // returns how many breps it produced.
      var gd_knots = new SimpleArrayDouble(extraKnots);
      var simpleArrayBreps = new SimpleArraySurfacePointer();
      double toleranceOut = 0.0;
      int resultCount = UnsafeNativeMethods.RhFitTrimSurface(Interop.NativeGeometryConstPointer(srfToFit), Interop.NativeGeometryConstPointer(edgeUsedForTrim), gd_knots.ConstPointer(), doc.ModelAbsoluteTolerance, false, simpleArrayBreps.NonConstPointer(), ref toleranceOut);
      // A zero count means the refit produced nothing, so the document is left unchanged.
      if (0 == resultCount)
      {
        RhinoApp.WriteLine("RefitTrim failed.");
        return Result.Failure;
      }
      // Only the first resultCount entries are added to the document.
      var breps = simpleArrayBreps.ToNonConstArray();
      for (int j = 0; j < resultCount; j++)
        doc.Objects.Add(breps[j]);
      doc.Views.Redraw();
      return Result.Success;
    }

    /// <summary>
    /// This command builds knots the same way but takes its spans from the first face's surface and
    /// fits a curve instead of a trim.
    /// </summary>
    [CommandStyle(Style.ScriptRunner)]
    public class TestFitCurveToSurface : Command
    {
      public override string EnglishName => "TestFitCurveToSurface";

      protected override Result RunCommand(RhinoDoc doc, RunMode mode)
      {
        Brep brep = null;
        Curve curveToFit;
        Vector3d direction;

        int insertKnots = 0;
        double extendLength = -1.0;
        bool bExtend = false;
        bool unused1 = false;
        bool unused2 = false;
        var rc = SurfaceRefittingCommandHelpers.PickFitCurveStuff(doc, out brep, out curveToFit, out direction, ref insertKnots, ref extendLength, ref bExtend, ref unused1, ref unused2);
        if (rc != Result.Success)
          return rc;

        // The underlying untrimmed surface is used, so the knot spans ignore the face's trims.
        var surfaceToFit = brep.Faces[0].UnderlyingSurface();
        List<double> extraKnots = new List<double>(0);
        if (0 != insertKnots)
        {
          // User may want to insert knots to improve accuracy of refit 
          bool bUV = SurfaceRefittingCommandHelpers.getCurveUorVFlow(curveToFit, surfaceToFit, doc.ModelAbsoluteTolerance, direction);
          int dir = bUV ? 0 : 1;
          int spanCount = surfaceToFit.SpanCount(dir);
          double[] spans = surfaceToFit.GetSpanVector(dir);
          double t0 = spans[0];
          double t1 = spans[spanCount];
          for (int i = 0; i < spanCount; i++)
          {
            double span0 = spans[i];
            double span1 = spans[i + 1];
            for (int j = 0; j < insertKnots; j++)
            {
              double t = (j + 1.0) / (insertKnots + 1.0);
              double knot = (1.0 - t) * span0 + t * span1;
              double t_new = (knot - t0) / (t1 - t0);
              extraKnots.Add(t_new);
            }
          }
        }

        // Merging keeps the list ascending and skips a value already present, as in TestFitTrim.
        if (extendLength > 0.0)
        {
          int count = extraKnots.Count;
          if (0 == count)
          {
            extraKnots.Add(extendLength);
          }
          else if (extendLength < extraKnots[0])
          {
            extraKnots.Insert(0, extendLength);
          }
          else if (extendLength > extraKnots[count - 1])
          {
            extraKnots.Add(extendLength);
          }
          else
          {
            for (int i = 0; i < (count - 1); i++)
            {
              if (extendLength > extraKnots[i] && extendLength < extraKnots[i + 1])
              {
                extraKnots.Insert(i + 1, extendLength);
                break;
              }
            }
          }
        }

        if (extendLength > 0.0)
        {
          int count = extraKnots.Count;
          if (0 == count)
          {
            extraKnots.Add(extendLength);
          }
          else if (extendLength < extraKnots[0])
          {
            extraKnots.Insert(0, extendLength);
          }
          else if (extendLength > extraKnots[count - 1])
          {
            extraKnots.Add(extendLength);
          }
          else
          {
            for (int i = 0; i < (count - 1); i++)
            {
              if (extendLength > extraKnots[i] && extendLength < extraKnots[i + 1])
              {
                extraKnots.Insert(i + 1, extendLength);
                break;
              }
            }
          }
        }

        var gd_knots = new SimpleArrayDouble(extraKnots);
        var simpleArrayCurves = new SimpleArrayCurvePointer();
        double toleranceOut = 0.0;
        // bExtend comes from the helper and is passed straight through, together with the picked
        // direction.
        int resultCount = UnsafeNativeMethods.RhFitCurveToSurface(Interop.NativeGeometryConstPointer(surfaceToFit), Interop.NativeGeometryConstPointer(curveToFit), direction, gd_knots.ConstPointer(), doc.ModelAbsoluteTolerance, bExtend, simpleArrayCurves.NonConstPointer(), ref toleranceOut);
        if (0 == resultCount)
        {
          RhinoApp.WriteLine("FitCurveToSurface failed.");
          return Result.Failure;
        }
        // Only resultCount curves are added, and views are redrawn once afterwards.
        var curves = simpleArrayCurves.ToNonConstArray();
        for (int j = 0; j < resultCount; j++)
          doc.Objects.Add(curves[j]);
        doc.Views.Redraw();
        return Result.Success;
      }
    }
  }
}
