/*
 * Decides whether to reverse a curve so that its direction agrees with an optional guide curve,
 * and outputs the curve together with a flag that is true when it was reversed. SolveInstance
 * picks one of four tests in order: no guide, an open straight guide, curves whose fitted planes
 * have normals within 45° of parallel or anti-parallel, and, for any other pair, a vote over
 * sampled tangents. CurvePlane supplies the planes, IsClockwise compares winding inside them, and
 * IsAligned does the vote. Every branch reverses the input curve in place before outputting it.
 */
using System;
using System.Drawing;
using Grasshopper.Kernel;
using Rhino;
using Rhino.Geometry;
using Rhino.Collections;

namespace CurveComponents
{
  public class Component_FlipCurve : GH_Component
  {
    public Component_FlipCurve() : base("Flip Curve", "Flip", "Flip a curve using an optional guide curve.", "Curve", "Util") { }

    protected override string HelpDescription
    {
      get
      {
        return Description + " If more than 50% of the base curve orientation is anti-parallel to the guide curve, the base curve is flipped and the 'flip action' is set to True." +
            "If no guide is provided, the curve is always flipped.";
      }
    }

    protected override void RegisterInputParams(GH_InputParamManager pManager)
    {
      pManager.AddCurveParameter("Curve", "C", "Curve to flip", GH_ParamAccess.item);
      pManager.AddCurveParameter("Guide", "G", "Optional guide curve", GH_ParamAccess.item);
      // Without a guide the component still solves, and it reverses the curve unconditionally.
      pManager[1].Optional = true;
    }

    protected override void RegisterOutputParams(GH_OutputParamManager pManager)
    {
      pManager.AddCurveParameter("Curve", "C", "Flipped curve", GH_ParamAccess.item);
      pManager.AddBooleanParameter("Flag", "F", "Flip action", GH_ParamAccess.item);
    }

    protected override void SolveInstance(IGH_DataAccess DA)
    {
      Curve crv = null, guide = null;
      if (!DA.GetData(0, ref crv)) return;
      // The return value is ignored because the guide is optional; guide stays null when nothing
      // is connected.
      DA.GetData(1, ref guide);

      // no guide
      if (guide == null)
      {
        crv.Reverse();
        DA.SetData(0, crv);
        DA.SetData(1, true);
        return;
      }

      // linear guide
      if (!guide.IsClosed && guide.IsLinear(guide.GetLength() * 0.01))
      {
        // An open guide that lies within 1% of its own length of a straight line is treated as a
        // direction vector from its start to its end.
        var gv = guide.PointAtEnd - guide.PointAtStart;

        // A closed curve has matching start and end points, so its chord has no direction to
        // compare.
        if (crv.IsClosed)
        {
          AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "A closed curve cannot be compared to a linear guide");
          DA.SetData(0, crv);
          DA.SetData(1, false);
          return;
        }

        var cv = crv.PointAtEnd - crv.PointAtStart;
        // With a 90° tolerance this returns 1 whenever the two chords point into the same
        // half-space, meaning their angle is under 90°, so the curve is kept as it is.
        if (gv.IsParallelTo(cv, RhinoMath.ToRadians(90.0)) == 1)
        {
          DA.SetData(0, crv);
          DA.SetData(1, false);
          return;
        }

        crv.Reverse();
        DA.SetData(0, crv);
        DA.SetData(1, true);
        return;
      }

      // fit best plane
      var crvPlane = CurvePlane(crv);
      // Either plane can be Plane.Unset when CurvePlane fails to find or fit one.
      var guidePlane = CurvePlane(guide);

      // Winding is measured on the control polygons rather than on the curves themselves.
      var cp0 = crv.ToNurbsCurve().Points.ControlPolygon();
      var cp1 = guide.ToNurbsCurve().Points.ControlPolygon();

      // Curve is roughly parallel or anti-parallel to guide
      switch (crvPlane.ZAxis.IsParallelTo(guidePlane.ZAxis, RhinoMath.ToRadians(45)))
      {
        // The normals point opposite ways, so a shared winding in space looks reversed in the two
        // local planes; curve and guide agree when the computed windings differ.
        case -1:
          var dir0 = IsClockwise(cp0, crvPlane);
          var dir1 = IsClockwise(cp1, guidePlane);
          // match
          if (dir0 != dir1)
          {
            DA.SetData(0, crv);
            DA.SetData(1, false);
            return;
          }
          // flip
          crv.Reverse();
          DA.SetData(0, crv);
          DA.SetData(1, true);
          return;

        // The normals point the same way, so curve and guide agree when the computed windings are
        // equal.
        case 1:
          var dir2 = IsClockwise(cp0, crvPlane);
          var dir3 = IsClockwise(cp1, guidePlane);
          // match
          if (dir2 == dir3)
          {
            DA.SetData(0, crv);
            DA.SetData(1, false);
            return;
          }
          // flip
          crv.Reverse();
          DA.SetData(0, crv);
          DA.SetData(1, true);
          return;

        default: break;
      }

      // Reached when the normals are more than 45° from both parallel and anti-parallel.
      AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "Guide and curve are not roughly co-planar, flipping may be unpredictable.");

      if (IsAligned(crv, guide))
      {
        DA.SetData(0, crv);
        DA.SetData(1, false);
        return;
      }
      crv.Reverse();
      DA.SetData(0, crv);
      DA.SetData(1, true);
    }

    /// <summary>
    /// The tolerance is 1% of the curve length, so a curve counts as planar if it deviates from a
    /// plane by less than that.
    /// </summary>
    private Plane CurvePlane(Curve curve)
    {
      Plane crvPlane;
      if (curve.TryGetPlane(out crvPlane, curve.GetLength() * 0.01))
        return crvPlane;
      // Fallback for non-planar curves: a least-squares plane through the control points.
      if (Plane.FitPlaneToPoints(curve.ToNurbsCurve().Points.ControlPolygon(), out crvPlane) == PlaneFitResult.Success)
        return crvPlane;
      return Plane.Unset;
    }

    /// <summary>
    /// Transforms the polyline passed in and may append a closing point to it, so each control
    /// polygon should be used for only one call.
    /// </summary>
    private bool IsClockwise(Polyline cp, Plane plane)
    {
      // transform to XY, project to z.=0.0
      cp.Transform(Transform.PlaneToPlane(plane, Plane.WorldXY));
      // Mapping the plane onto world XY puts the polygon in plane coordinates, and projecting
      // drops the residual Z left by non-planar points.
      cp.Transform(Transform.PlanarProjection(Plane.WorldXY));

      if (!cp.IsClosed) { cp.Add(cp[0]); }

      var area = 0.0;
      // Summing (x₂−x₁)(y₂+y₁) over the edges gives minus twice the signed area; for the
      // counter-clockwise unit square (0,0),(1,0),(1,1),(0,1) the terms are 0, 0, −2, 0, so the
      // total is −2 and the result is false.
      for (var i = 0; i < cp.Count - 1; i++)
      {
        double width = cp[i + 1].X - cp[i].X;
        double height = cp[i + 1].Y + cp[i].Y;
        area += width * height;
      }

      return area > 0;
    }

    /// <summary>
    /// Samples the curve at evenly spaced parameters, finds the closest point on the guide for each
    /// sample and votes +1 when the two tangents point into the same half-space, −1 otherwise; a
    /// tie counts as aligned.
    /// </summary>
    private bool IsAligned(Curve curve, Curve guide)
    {
      // For example, 4 spans of degree 3 give 12 samples; the end parameter is never sampled
      // because i stops before spans.
      var spans = curve.SpanCount * Math.Min(curve.Degree, 3);
      var align = 0;
      for (var i = 0; i < spans; i++)
      {
        var t = curve.Domain.ParameterAt(i / (double)spans);
        var crvPt = curve.PointAt(t);
        var crvVec = curve.TangentAt(t);
        double gt;
        // A sample whose closest point cannot be found casts no vote.
        if (!guide.ClosestPoint(crvPt, out gt)) { continue; }
        var guideVec = guide.TangentAt(gt);

        if (crvVec.IsParallelTo(guideVec, RhinoMath.ToRadians(90)) >= 0) { align++; }
        else { align--; }
      }

      return align >= 0;
    }

    public override GH_Exposure Exposure { get { return GH_Exposure.primary; } }
    public override Guid ComponentGuid { get { return new Guid("{22990B1F-9BE6-477c-AD89-F775CD347105}"); } }

    protected override Bitmap Icon { get { return Properties.Resources.CurveFlip_24x24; } }
  }
}
