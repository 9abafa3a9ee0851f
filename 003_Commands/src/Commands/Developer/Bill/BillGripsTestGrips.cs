/*
 * Custom grips for NURBS surfaces and curves, where each grip reports directions, parameters and
 * CV indices computed from its own indices, so a caller can compare them with the Expected*
 * properties. BillSurfaceTestGrips and BillCurveTestGrips build one grip per control point and
 * start each grip at that point. They resolve CV lookups and neighbor steps with flat-index
 * arithmetic. NewGeometry rebuilds a surface or curve from the current grip locations once any
 * grip has moved. Flags on BillGripsTestGrip switch on re-entrant direction calls and out-of-range
 * CV indices, and a counter records restore calls.
 */
using Rhino;
using Rhino.DocObjects;
using Rhino.DocObjects.Custom;
using Rhino.Geometry;

namespace Commands.Commands.Developer.Bill
{
  // Test fixtures for custom grips: grip directions, surface and curve
  // parameters, CV indices, grip restore (OnUndoMove), and neighbor-grip
  // iteration.
  internal class BillGripsTestGrip : CustomGripObject
  {
    /// <summary>
    /// Control-point grid indices, set by the owning grips collection; the curve grips set only I,
    /// so J stays 0.
    /// </summary>
    internal int I;
    internal int J;
    private double m_weight = 1.0;
    public override double Weight { get { return m_weight; } set { m_weight = value; } }

    internal int CvIndex;
    internal bool Reentrant;
    internal bool ReentryRan;
    internal bool ReentryResult;
    internal int UndoMoveCalls;

    /// <summary>
    /// Each expected value is a simple function of the indices; for example I=2, J=1 gives
    /// X=(3,0,0), Y=(0,3,0), Z=(0,0,6), U=0.25 and V=0.25.
    /// </summary>
    internal Vector3d ExpectedX { get { return new Vector3d(1 + I, 0, 0); } }
    internal Vector3d ExpectedY { get { return new Vector3d(0, 2 + J, 0); } }
    internal Vector3d ExpectedZ { get { return new Vector3d(0, 0, 3 + I + J); } }
    internal double ExpectedU { get { return 0.125 * I; } }
    internal double ExpectedV { get { return 0.25 * J; } }
    internal double ExpectedT { get { return 0.5 * CvIndex; } }
    internal IndexPair ExpectedIJ0 { get { return new IndexPair(I, J); } }
    /// <summary>
    /// Both indices wrap modulo CvCount, so with CvCount 4, I=3 and J=1 the second pair is (0,2).
    /// </summary>
    internal IndexPair ExpectedIJ1 { get { return new IndexPair((I + 1) % CvCount, (J + 1) % CvCount); } }
    internal int ExpectedCv0 { get { return CvIndex; } }
    internal int ExpectedCv1 { get { return (CvIndex + 1) % CvCount; } }
    /// <summary>
    /// Defaults to 4, but both grips collections overwrite it from the control-point count.
    /// </summary>
    internal int CvCount = 4;
    internal bool BadIndices;

    protected override bool EvaluateGripDirections(out Vector3d x, out Vector3d y, out Vector3d z)
    {
      x = y = z = Vector3d.Zero;
      // When Reentrant is set, the public GetGripDirections is called from inside this override,
      // and its outcome is recorded before the expected vectors are returned anyway.
      if (Reentrant)
      {
        Vector3d rx, ry, rz;
        ReentryResult = GetGripDirections(out rx, out ry, out rz);
        ReentryRan = true;
      }
      x = ExpectedX;
      y = ExpectedY;
      z = ExpectedZ;
      return true;
    }

    protected override bool EvaluateSurfaceParameters(out double u, out double v)
    {
      u = ExpectedU;
      v = ExpectedV;
      return true;
    }

    protected override bool EvaluateCurveParameter(out double t)
    {
      t = ExpectedT;
      return true;
    }

    protected override IndexPair[] EvaluateSurfaceCVIndices()
    {
      if (BadIndices)
      {
        // Second pair references a non-existent CV; override must skip it.
        return new[] { ExpectedIJ0, new IndexPair(I + 100, J + 100) };
      }
      return new[] { ExpectedIJ0, ExpectedIJ1 };
    }

    protected override int[] EvaluateCurveCVIndices()
    {
      if (BadIndices)
        return new[] { CvIndex, CvIndex + 100 };
      return new[] { ExpectedCv0, ExpectedCv1 };
    }

    protected override void OnUndoMove()
    {
      // Counts calls so a check can confirm the restore hook fired.
      UndoMoveCalls++;
    }
  }

  // Baseline: no grip overrides at all.
  internal class BillPlainTestGrip : CustomGripObject
  {
  }

  internal class BillSurfaceTestGrips : CustomObjectGrips
  {
    private readonly NurbsSurface m_surface;

    /// <summary>
    /// Grips are added row by row, with U outer and V inner, so grip (i,j) sits at flat index
    /// i*CountV+j; plainGrips builds baseline grips that carry no indices.
    /// </summary>
    internal BillSurfaceTestGrips(NurbsSurface surface, bool plainGrips) : base(ObjectGripsType.Surface)
    {
      m_surface = surface;
      for (int i = 0; i < surface.Points.CountU; i++)
      {
        for (int j = 0; j < surface.Points.CountV; j++)
        {
          CustomGripObject g;
          if (plainGrips)
            g = new BillPlainTestGrip();
          else
            g = new BillGripsTestGrip { I = i, J = j, CvIndex = i, CvCount = surface.Points.CountU };

          Point3d p = surface.Points.GetControlPoint(i, j).Location;
          // Original and current locations both start at the control point.
          g.OriginalLocation = g.CurrentLocation = p;
          AddGrip(g);
        }
      }
    }

    protected override NurbsSurface NurbsSurface()
    {
      return m_surface;
    }

    protected override GripObject NurbsSurfaceGrip(int i, int j)
    {
      // For example, with CountV 3 the grip (2,1) is at flat index 7.
      int flat = i * m_surface.Points.CountV + j;
      if (flat < 0 || flat >= GripCount)
        return null;
      return Grip(flat);
    }

    protected override GripObject NeighborGrip(int gripIndex, int dr, int ds, int dt, bool wrap)
    {
      // Surfaces have no third direction, and wrap is ignored, so any step off the grid returns
      // null; with CountV 3, index 4 is (1,1), and dr=1, ds=-1 gives (2,0), which is index 6.
      if (dt != 0 || gripIndex < 0 || gripIndex >= GripCount)
        return null;
      int vCount = m_surface.Points.CountV;
      int i = (gripIndex / vCount) + dr;
      int j = (gripIndex % vCount) + ds;
      if (i < 0 || i >= m_surface.Points.CountU || j < 0 || j >= vCount)
        return null;
      return Grip(i * vCount + j);
    }

    protected override GeometryBase NewGeometry()
    {
      bool moved = false;
      // The loop stops at the first moved grip; if none has moved, no new geometry is produced.
      for (int i = 0; i < GripCount && !moved; i++)
        moved = Grip(i).Moved;
      if (!moved)
        return null;

      // The duplicate is edited so m_surface keeps the original points.
      var surface = m_surface.Duplicate() as NurbsSurface;
      if (surface == null)
        return null;

      for (int i = 0; i < GripCount; i++)
      {
        if (Grip(i) is BillGripsTestGrip g)
          surface.Points.SetPoint(g.I, g.J, g.CurrentLocation);
      }
      return Brep.CreateFromSurface(surface);
    }
  }

  internal class BillCurveTestGrips : CustomObjectGrips
  {
    private readonly NurbsCurve m_curve;

    internal BillCurveTestGrips(NurbsCurve curve) : base(ObjectGripsType.Curve)
    {
      m_curve = curve;
      // One grip per CV, in order, so grip index equals CV index.
      for (int i = 0; i < curve.Points.Count; i++)
      {
        var g = new BillGripsTestGrip { I = i, CvIndex = i, CvCount = curve.Points.Count };
        Point3d p = curve.Points[i].Location;
        g.OriginalLocation = g.CurrentLocation = p;
        AddGrip(g);
      }
    }

    protected override NurbsCurve NurbsCurve()
    {
      return m_curve;
    }

    protected override GripObject NurbsCurveGrip(int i)
    {
      if (i < 0 || i >= GripCount)
        return null;
      return Grip(i);
    }

    protected override GripObject NeighborGrip(int gripIndex, int dr, int ds, int dt, bool wrap)
    {
      // Only the first direction steps along a curve, and nothing wraps at the ends.
      if (ds != 0 || dt != 0)
        return null;
      int idx = gripIndex + dr;
      if (idx < 0 || idx >= GripCount)
        return null;
      return Grip(idx);
    }

    protected override GeometryBase NewGeometry()
    {
      bool moved = false;
      for (int i = 0; i < GripCount && !moved; i++)
        moved = Grip(i).Moved;
      if (!moved)
        return null;

      var curve = m_curve.Duplicate() as NurbsCurve;
      if (curve == null)
        return null;

      for (int i = 0; i < GripCount; i++)
        curve.Points.SetPoint(i, Grip(i).CurrentLocation);
      return curve;
    }
  }
}
