/*
 * Moves the control points of a planar-style curve sideways within a plane, approximating an
 * offset without rebuilding the curve. SolveInstance sets up the plane and distance, OffsetLoose
 * walks the NURBS control points, and OffsetPoint2 computes the new position for each one from the
 * neighbouring edges of the control polygon. Tangent0 and Tangent1 find those edges and skip
 * coincident points. The curve's structure, weights and knots stay the same; only the point
 * locations change.
 */
using System;
using System.Drawing;
using Grasshopper.Kernel;
using Rhino;
using Rhino.Geometry;

namespace CurveComponents
{
  public class Component_OffsetCurveLoose : GH_Component, IGH_InitCodeAware
  {
    public Component_OffsetCurveLoose() : base("Offset Curve Loose", "Offset (L)", "Offset the control-points of a curve with a specified distance.", "Curve", "Util") { }

    /// <summary>
    /// Text typed onto a new component is applied to input 1, the distance.
    /// </summary>
    void IGH_InitCodeAware.SetInitCode(string code) { this.AssignInitCodeToInputParameter(1, code); }

    protected override void RegisterInputParams(GH_InputParamManager pManager)
    {
      pManager.AddCurveParameter("Curve", "C", "Curve to offset", GH_ParamAccess.item);
      pManager.AddNumberParameter("Distance", "D", "Offset distance", GH_ParamAccess.item, 1.0);
      pManager.AddPlaneParameter("Plane", "P", "Optional Plane for offset operation", GH_ParamAccess.item);
      pManager[2].Optional = true;
    }

    protected override void RegisterOutputParams(GH_OutputParamManager pManager)
    {
      pManager.AddCurveParameter("Curve", "C", "Resulting offset", GH_ParamAccess.item);
    }

    protected override void SolveInstance(IGH_DataAccess access)
    {
      Curve crv = null;
      double distance = double.NaN;
      Plane plane = Plane.Unset;
      if (!access.GetData(0, ref crv)) { return; }
      if (!access.GetData(1, ref distance)) { return; }
      access.GetData(2, ref plane);

      if (!plane.IsValid)
      {
        var curve = crv;
        // The tolerance is the whole bounding-box diagonal, so this succeeds for most curves,
        // including clearly non-planar ones.
        if (!curve.TryGetPlane(out plane, curve.GetBoundingBox(false).Diagonal.Length))
        {
          this.AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "No offset plane could be constructed from the curve");
          return;
        }
      }

      if (!plane.IsValid) { return; }
      if (!RhinoMath.IsValidDouble(distance)) { return; }

      // A zero distance outputs the input curve itself instead of a modified copy.
      if (distance.Equals(0.0))
      {
        access.SetData(0, crv);
        return;
      }

      // OffsetLoose edits this NURBS copy in place, so it is what gets output.
      var nurbsCurve = crv.ToNurbsCurve();
      if (!OffsetLoose(nurbsCurve, distance, plane))
      {
        this.AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Offset failed. Input curve is invalid.");
        access.SetData(0, crv);
        return;
      }

      access.SetData(0, nurbsCurve);
    }

    static bool OffsetLoose(NurbsCurve crv, double distance, Plane plane)
    {
      if (crv == null || !crv.IsValid) { return false; }
      // Periodic curves repeat their first Degree points at the end, which would otherwise put
      // duplicates into the polygon.
      var cp = crv.Points.ControlPolygon();
      if (cp == null || cp.Count < 2) { return false; }

      bool periodic = crv.IsPeriodic;
      // Dropping all but one of the repeated trailing points leaves a closed polygon, so the seam wraps.
      if (periodic && crv.Degree > 1) { cp.RemoveRange(cp.Count - crv.Degree + 1, crv.Degree - 1); }
      for (int i = 0; i < crv.Points.Count; i++)
      {
        int idx = i;
        // Maps the repeated trailing control points onto their originals; with 7 points of degree
        // 3 the divisor is 4, so points 4, 5 and 6 reuse polygon points 0, 1 and 2 and move
        // identically.
        if (periodic) { idx = idx % (crv.Points.Count - crv.Degree); }
        var pt = OffsetPoint2(cp, idx, distance, plane);
        if (!pt.IsValid || pt == Point3d.Unset) { return false; }

        var cv = crv.Points[i];
        cv.Location = pt;
        crv.Points[i] = cv;
      }

      return true;
    }

    /// <summary>
    /// Offsets one polygon vertex along the in-plane bisector of its incoming and outgoing edges,
    /// on the right of the travel direction with respect to the plane normal.
    /// </summary>
    static Point3d OffsetPoint2(Polyline cp, int idx, double distance, Plane plane)
    {
      bool wrap = cp.IsClosed;

      var t0 = Tangent0(cp, idx, wrap);
      var t1 = Tangent1(cp, idx, wrap);
      if (!t0.IsValid || t0 == Vector3d.Unset || !t1.IsValid || t1 == Vector3d.Unset) { return Point3d.Unset; }

      var angle = Vector3d.VectorAngle(t0, t1);
      // A full reversal of direction has no usable bisector, so the vertex stays put.
      if (angle >= Math.PI) { return cp[idx]; }

      var bisect = t0 + t1;
      bisect.Transform(Transform.PlanarProjection(plane));
      // The sum of the two edge directions is rotated by −90° about the plane normal, so that it
      // points across the corner rather than along it.
      bisect.Rotate(-Math.PI / 2.0, plane.ZAxis);
      if (!bisect.Unitize()) { return cp[idx]; }

      // Dividing by cos(angle/2) keeps both adjacent edges at the requested distance; at a 90°
      // turn with distance 1 the vertex moves 1/cos(45°) ≈ 1.414, and on a straight run it moves
      // exactly 1.
      var length = distance / Math.Cos(0.5 * angle);
      bisect *= length;
      return cp[idx] + (bisect);
    }

    /// <summary>
    /// Returns the unit direction from the nearest earlier vertex that differs from cp[idx],
    /// skipping coincident points.
    /// </summary>
    static Vector3d Tangent0(Polyline cp, int idx, bool wrap)
    {
      if (cp == null || !cp.IsValid) { return Vector3d.Unset; }     // error

      for (var i = idx - 1; i > Int32.MinValue; i--)
      {
        var id = i;
        if (id < 0)
        {
          // The last point of a closed polygon repeats the first, so wrapping adds Count−1 rather
          // than Count; an open polygon at its start falls back to the outgoing edge.
          if (wrap) { id += cp.Count - 1; }
          else { return Tangent1(cp, idx, false); }
        }
        if (id == idx) { return Vector3d.Unset; } // bail if we have looped all the way round
        var tv = cp[idx] - cp[id];
        if (tv.Unitize()) { return tv; }
      }

      return Vector3d.Unset;
    }

    /// <summary>
    /// Mirror of Tangent0, looking forward for the nearest vertex that differs from cp[idx].
    /// </summary>
    static Vector3d Tangent1(Polyline cp, int idx, bool wrap)
    {
      if (cp == null || !cp.IsValid) { return Vector3d.Unset; }     // error

      for (var i = idx + 1; i < Int32.MaxValue; i++)
      {
        var id = i;
        if (id >= cp.Count)
        {
          // At the end of an open polygon the incoming edge is used, so end points move
          // perpendicular to their single edge.
          if (wrap) { id -= cp.Count - 1; }
          else { return Tangent0(cp, idx, false); }
        }
        if (id == idx) { return Vector3d.Unset; } // bail if we have looped all the way round
        var tv = cp[id] - cp[idx];
        if (tv.Unitize()) { return tv; }
      }

      return Vector3d.Unset;
    }

    public override GH_Exposure Exposure { get { return GH_Exposure.secondary | GH_Exposure.obscure; } }
    public override Guid ComponentGuid { get { return new Guid("{80E55FC2-933B-4bfb-A353-12358786DBA8}"); } }
    protected override Bitmap Icon { get { return Properties.Resources.CurveOffsetLoose_24x24; } }
  }
}
