/*
 * Moves every control point of a curve in 3D by a given distance along a direction derived from
 * its neighbouring control points. The first pass uses the negated sum of unit vectors to the
 * previous and next points, which points away from the neighbours and is zero on straight runs and
 * at open ends. The second pass fills each zero direction from the nearest non-zero directions
 * found before and after it, using CpIndex so that closed and periodic curves wrap. The third pass
 * applies the scaled directions. OffsetCurve repeats the same passes on a curve it receives, and
 * MeasureDeviation compares two curves at shared parameters.
 */
using System;
using System.Drawing;
using Grasshopper.Kernel;
using Rhino;
using Rhino.Geometry;

namespace CurveComponents
{
  public class Component_OffsetCurveLoose3D : GH_Component, IGH_InitCodeAware
  {
    public Component_OffsetCurveLoose3D() : base("Offset Loose 3D", "Offset (3D)", "Offset the control-points of a curve with a specified distance in 3D.", "Curve", "Util") { }

    /// <summary>
    /// Text typed onto a new component is applied to input 1, the distance.
    /// </summary>
    void IGH_InitCodeAware.SetInitCode(string code) { this.AssignInitCodeToInputParameter(1, code); }

    protected override void RegisterInputParams(GH_InputParamManager pManager)
    {
      pManager.AddCurveParameter("Curve", "C", "Curve to offset", GH_ParamAccess.item);
      pManager.AddNumberParameter("Distance", "D", "Offset distance", GH_ParamAccess.item, 1.0);
    }

    protected override void RegisterOutputParams(GH_OutputParamManager pManager)
    {
      pManager.AddCurveParameter("Curve", "C", "Resulting offset", GH_ParamAccess.item);
    }

    protected override void SolveInstance(IGH_DataAccess DA)
    {
      Curve crv = null;
      double dist = double.NaN;
      if (!DA.GetData(0, ref crv)) return;
      if (!DA.GetData(1, ref dist)) return;

      if (!RhinoMath.IsValidDouble(dist)) { return; }
      if (dist == 0.0)
      {
        DA.SetData(0, crv);
        return;
      }

      // The control points of this NURBS copy are moved in place and output.
      NurbsCurve nc = crv.ToNurbsCurve();
      int count = nc.Points.Count;
      var pts = new Point3d[count];
      var vecs = new Vector3d[count];
      var frames = new Plane[count];

      for (int i = 0; i < count; i++)
      {
        pts[i] = nc.Points[i].Location;
        double t = nc.GrevilleParameter(i);
        frames[i] = new Plane(nc.PointAt(t), nc.TangentAt(t));

        // For the first point of an open curve the previous index is the point itself, so v0
        // cannot be unitized and the direction stays zero for the second pass.
        Point3d p0 = PrevControlPoint(nc, i);
        Point3d p1 = NextControlPoint(nc, i);
        var v0 = p0 - pts[i];
        var v1 = p1 - pts[i];
        if (v0.Unitize() && v1.Unitize())
        {
          // Neighbours that lie exactly opposite each other cancel to zero, so straight stretches
          // also defer to the second pass.
          vecs[i] = -(v0 + v1);
          if (!vecs[i].Unitize())
            vecs[i] = Vector3d.Zero;
        }
      }

      // Uses the directions from the first pass as they stand; a direction filled here is seen as
      // non-zero by later points in the same pass.
      for (int i = 0; i < count; i++)
      {
        if (vecs[i].IsZero)
        {
          Vector3d v0 = Vector3d.Zero, v1 = Vector3d.Zero;
          Point3d x0 = pts[i], x1 = pts[i];

          int idx = CpIndex(nc, i);
          for (int j = 0; j < nc.Points.Count; j++)
          {
            // CpIndex wraps across the seam on closed curves and returns −1 past the end of an
            // open curve, which stops the search.
            idx = CpIndex(nc, idx - 1);
            if (idx < 0) break;
            if (!vecs[idx].IsZero)
            {
              v0 = vecs[idx];
              x0 = pts[idx];
              break;
            }
          }

          idx = CpIndex(nc, i);
          for (int j = 0; j < nc.Points.Count; j++)
          {
            idx = CpIndex(nc, idx + 1);
            if (idx < 0) break;
            if (!vecs[idx].IsZero)
            {
              v1 = vecs[idx];
              x1 = pts[idx];
              break;
            }
          }

          // Every direction is zero, as with a straight line, so the input curve is output
          // unchanged.
          if (v0.IsZero && v1.IsZero)
          {
            AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Curve cannot be offset");
            DA.SetData(0, crv);
            return;
          }

          if (v0.IsZero)
            vecs[i] = v1;
          else if (v1.IsZero)
            vecs[i] = v0;
          else
          {
            // Blends the two found directions by where the point projects onto the line between
            // their control points; at the midpoint t is 0.5 and the result is their average, and
            // t can fall outside 0 to 1.
            var line = new Line(x0, x1);
            double t = line.ClosestParameter(pts[i]);
            vecs[i] = v0 + t * (v1 - v0);
          }
        }
      }

      for (int i = 0; i < nc.Points.Count; i++)
      {
        ControlPoint cp = nc.Points[i];
        cp.Location += vecs[i] * dist;
        nc.Points[i] = cp;
      }

      DA.SetData(0, nc);
    }

    /// <summary>
    /// Same three passes as SolveInstance, but applied to the curve it receives and reporting
    /// failure through the return value instead of through outputs.
    /// </summary>
    bool OffsetCurve(NurbsCurve curve, double distance)
    {
      int count = curve.Points.Count;
      var pts = new Point3d[count];
      var vecs = new Vector3d[count];
      var frames = new Plane[count];

      for (int i = 0; i < count; i++)
      {
        pts[i] = curve.Points[i].Location;
        double t = curve.GrevilleParameter(i);
        frames[i] = new Plane(curve.PointAt(t), curve.TangentAt(t));

        Point3d p0 = PrevControlPoint(curve, i);
        Point3d p1 = NextControlPoint(curve, i);
        var v0 = p0 - pts[i];
        var v1 = p1 - pts[i];
        if (v0.Unitize() && v1.Unitize())
        {
          vecs[i] = -(v0 + v1);
          if (!vecs[i].Unitize())
            vecs[i] = Vector3d.Zero;
        }
      }

      for (int i = 0; i < count; i++)
      {
        if (vecs[i].IsZero)
        {
          Vector3d v0 = Vector3d.Zero, v1 = Vector3d.Zero;
          Point3d x0 = pts[i], x1 = pts[i];

          int idx = CpIndex(curve, i);
          for (int j = 0; j < curve.Points.Count; j++)
          {
            idx = CpIndex(curve, idx - 1);
            if (idx < 0) break;
            if (!vecs[idx].IsZero)
            {
              v0 = vecs[idx];
              x0 = pts[idx];
              break;
            }
          }

          idx = CpIndex(curve, i);
          for (int j = 0; j < curve.Points.Count; j++)
          {
            idx = CpIndex(curve, idx + 1);
            if (idx < 0) break;
            if (!vecs[idx].IsZero)
            {
              v1 = vecs[idx];
              x1 = pts[idx];
              break;
            }
          }

          if (v0.IsZero && v1.IsZero)
          {
            AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Curve cannot be offset");
            return false;
          }

          if (v0.IsZero)
            vecs[i] = v1;
          else if (v1.IsZero)
            vecs[i] = v0;
          else
          {
            var line = new Line(x0, x1);
            double t = line.ClosestParameter(pts[i]);
            vecs[i] = v0 + t * (v1 - v0);
          }
        }
      }

      for (int i = 0; i < curve.Points.Count; i++)
      {
        ControlPoint cp = curve.Points[i];
        cp.Location += vecs[i] * distance;
        curve.Points[i] = cp;
      }

      return true;
    }

    /// <summary>
    /// Normalises a control-point index that may be one step beyond either end: −1 and Count wrap
    /// on closed curves, and on periodic curves the repeated trailing points map onto their
    /// originals; anything else out of range gives −1.
    /// </summary>
    static int CpIndex(NurbsCurve curve, int index)
    {
      int cc = curve.Points.Count;

      if (index < -1) { return -1; }

      if (index > cc) { return -1; }

      if (index == -1)
      {
        // On a closed non-periodic curve the last point repeats the first, so the point before
        // index 0 is Count−2.
        if (!curve.IsClosed) { return -1; }
        else if (!curve.IsPeriodic) { return cc - 2; }
        else { return cc - (curve.Degree + 1); }
      }
      else if (index == cc)
      {
        // Stepping forward past the end of a closed curve lands one point after the seam, on 1, or
        // on Degree for a periodic curve.
        if (!curve.IsClosed) { return -1; }
        else if (!curve.IsPeriodic) { return 1; }
        else { return curve.Degree; }
      }
      else if (curve.IsPeriodic)
      {
        // With 7 points of degree 3, indices 4, 5 and 6 map to 0, 1 and 2.
        if (index >= cc - curve.Degree)
          return curve.Degree - (cc - index);
      }
      return index;
    }

    static Point3d PrevControlPoint(NurbsCurve curve, int index)
    {
      return curve.Points[PrevControlPointIndex(curve, index)].Location;
    }

    /// <summary>
    /// Same wrapping as CpIndex for one step back, except that an open curve at index 0 returns 0,
    /// the point itself.
    /// </summary>
    static int PrevControlPointIndex(NurbsCurve curve, int index)
    {
      if (index > 0) { return index - 1; }

      if (!curve.IsClosed) { return 0; }

      if (!curve.IsPeriodic) { return curve.Points.Count - 2; }

      // A periodic curve repeats Degree points, so the last distinct point before the seam is
      // Count−(Degree+1).
      return curve.Points.Count - (curve.Degree + 1);
    }

    static Point3d NextControlPoint(NurbsCurve curve, int index)
    {
      return curve.Points[NextControlPointIndex(curve, index)].Location;
    }

    /// <summary>
    /// An open curve at its last index returns that index, so the direction to the next point is
    /// zero.
    /// </summary>
    static int NextControlPointIndex(NurbsCurve curve, int index)
    {
      int cc = curve.Points.Count;

      if (index < cc - 1) { return index + 1; }

      if (!curve.IsClosed) { return cc - 1; }

      if (!curve.IsPeriodic) { return 1; }

      return curve.Degree;
    }

    /// <summary>
    /// Returns how far the distance between the two curves, evaluated at the same parameter,
    /// exceeds |target|, with the parameter where that happens; both curves are sampled over c0's
    /// domain.
    /// </summary>
    static double MeasureDeviation(Curve c0, Curve c1, double target, out double parameter)
    {
      parameter = 0;
      double max = 0;

      var domain = c0.Domain;
      // 50 samples per span plus the end point, so 2 spans give 101 samples.
      int count = c0.SpanCount * 50;
      for (int i = 0; i <= count; i++)
      {
        double t = i / (double)count;
        t = domain.ParameterAt(t);
        var p0 = c0.PointAt(t);
        var p1 = c1.PointAt(t);
        double devi = p0.DistanceTo(p1) - Math.Abs(target);
        // The maximum starts at 0, so the result is never negative, and parameter stays 0 when no
        // sample exceeds the target.
        if (devi > max)
        {
          max = devi;
          parameter = t;
        }
      }

      return max;
    }

    public override GH_Exposure Exposure { get { return GH_Exposure.hidden; } }
    public override Guid ComponentGuid { get { return new Guid("{C6FE61E7-25E2-4333-9172-F4E2A123FCFE}"); } }

    protected override Bitmap Icon { get { return Properties.Resources.CurveOffsetLoose_24x24; } }
  }
}
