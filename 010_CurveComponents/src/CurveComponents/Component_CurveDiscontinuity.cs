using System;
using System.Collections.Generic;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Types;
using Rhino.Collections;
using Rhino.Geometry;
using CurveComponents.Properties;
using System.Drawing;
using Rhino;

namespace CurveComponents
{
  /// <summary>
  /// Find geometric discontinuities along a curve.
  /// </summary>
  public class Component_CurveDiscontinuity : GH_Component
  {
    public Component_CurveDiscontinuity()
      : base("Discontinuity", "Disc", "Find all discontinuities along a curve.", "Curve", "Analysis")
    {
    }

    protected override void RegisterInputParams(GH_InputParamManager pManager)
    {
      pManager.Register_CurveParam("Curve", "C", "Curve to analyse");
      pManager.Register_IntegerParam("Level", "L", "Level of discontinuity to test for (see help topic for details)", 1);
    }

    protected override void RegisterOutputParams(GH_OutputParamManager pManager)
    {
      pManager.Register_PointParam("Points", "P", "Points at discontinuities");
      pManager.Register_DoubleParam("Parameters", "t", "Curve parameters at discontinuities");
    }

    protected override void SolveInstance(IGH_DataAccess DA)
    {
      Curve curve = null;
      int level = 1;

      if (!DA.GetData(0, ref curve))
        return;

      if (!DA.GetData(1, ref level))
        return;

      // Out-of-range levels are clamped rather than rejected, e.g. 5 becomes 3 and 0 becomes 1, so
      // output is still produced alongside the warning.
      if (level < 1 || level > 3)
      {
        AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "Invalid discontinuity level (1 <= Level <= 3)");
        level = Math.Min(Math.Max(level, 1), 3);
      }

      Continuity continuity = Continuity.C1_locus_continuous;
      switch (level)
      {
        case 1:
          continuity = Continuity.C1_locus_continuous;
          break;
        case 2:
          continuity = Continuity.C2_locus_continuous;
          break;
        case 3:
          continuity = Continuity.Cinfinity_continuous;
          break;
      }

      double t0 = curve.Domain.Min;
      double t1 = curve.Domain.Max;

      double t = t0;
      List<double> discontinuities = new List<double>();
      switch (continuity)
      {
        // On a closed curve the start counts as a break only if the end tangents differ; an open
        // curve always breaks at its start.
        case Continuity.C1_locus_continuous:
          if (curve.IsClosed)
          {
            if (curve.TangentAt(t0).IsParallelTo(curve.TangentAt(t1)) != 1)
              discontinuities.Add(t0);
          }
          else
            discontinuities.Add(t0);
          break;
        
        case Continuity.C2_locus_continuous:
          if (curve.IsClosed)
          {
            // Curvature vectors are compared exactly, so any tiny mismatch at the seam reports a
            // break at t0.
            if (curve.CurvatureAt(t0) != curve.CurvatureAt(t1))
              discontinuities.Add(t0);
          }
          else
            discontinuities.Add(t0);
          break;
        
        // The start is always reported at this level, even for closed curves.
        case Continuity.Cinfinity_continuous:
          discontinuities.Add(t0);
          break;
      }

      // Each search starts just past the previous break by moving t0 forward; the loop ends when
      // no further discontinuity is found.
      while (curve.GetNextDiscontinuity(continuity, t0, t1, out t))
      {
        // Stops when the next break is the domain end, since that end is added separately below
        // for open curves or already covered by the start for closed ones.
        if (Math.Abs(t1 - t) < 4.9407e-320)
          break;

        discontinuities.Add(t);
        t0 = t;
      }

      // Closed curves share start and end, so only open curves get the end point to avoid a
      // duplicate.
      if (!curve.IsClosed)
        discontinuities.Add(t1);

      List<GH_Number> ts = new List<GH_Number>();
      List<GH_Point> ps = new List<GH_Point>();
      foreach (double c in discontinuities)
      {
        double d = c;
        ts.Add(new GH_Number(d));
        ps.Add(new GH_Point(curve.PointAt(d)));
      }

      DA.SetDataList(0, ps);
      DA.SetDataList(1, ts);
    }

    public override GH_Exposure Exposure
    {
      get { return GH_Exposure.secondary | GH_Exposure.obscure; }
    }

    public override Guid ComponentGuid
    {
      // Stored in saved files to identify this component, so it must not change.
      get { return new Guid("{269EAA85-9997-4d77-A9BA-4C58CB45C9D3}"); }
    }

    #region icon
    protected override Bitmap Icon
    {
      get { return Resources.Custom_24x24_Discontinuity; }
    }
    #endregion
  }
}
