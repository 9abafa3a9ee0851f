// Stand-in for the host's matcher of several edges of a NURBS surface at once: each constraint is a
// target curve; the surface side nearest it is moved onto it (its control points, refined a few times
// at their Greville points), and for G1 and G2 the next one or two rows move with it so the surface
// keeps its own cross-boundary tangent and curvature; the opposite side's row always stays.
using System;
using System.Collections.Generic;
using System.Linq;

namespace Rhino.Geometry
{
  public class NurbsMultiMatcher
  {
    public enum EdgeContinuityOption { G0, G1, G2 }

    readonly NurbsSurface m_surface;
    readonly List<(NurbsCurve target, EdgeContinuityOption continuity)> m_constraints = new List<(NurbsCurve, EdgeContinuityOption)>();

    /// <summary>The surface to change (left as it is) and the edges the user picked.</summary>
    public NurbsMultiMatcher(NurbsSurface surface, IEnumerable<BrepEdge> edges)
    {
      m_surface = surface;
      Edges = edges?.ToList() ?? new List<BrepEdge>();
    }
    public IList<BrepEdge> Edges { get; }
    public NurbsSurface LastResultSurface { get; private set; }

    /// <summary>Adds the target curve with its continuity, or changes the continuity of a curve already given.</summary>
    public bool EditConstraint(NurbsCurve target, EdgeContinuityOption continuity)
    {
      if (target == null) return false;
      int i = m_constraints.FindIndex(c => ReferenceEquals(c.target, target) || SameCurve(c.target, target));
      if (i >= 0) m_constraints[i] = (m_constraints[i].target, continuity);
      else m_constraints.Add((target, continuity));
      return true;
    }

    static bool SameCurve(Curve a, Curve b)
    {
      for (int k = 0; k <= 4; k++)
        if (a.PointAt(a.Domain.ParameterAt(k / 4.0)).DistanceTo(b.PointAt(b.Domain.ParameterAt(k / 4.0))) > RhinoMath.SqrtEpsilon) return false;
      return true;
    }

    /// <summary>Point of side k (0 v=min, 1 u=max, 2 v=max, 3 u=min) at s in [0, 1] along it.</summary>
    static Point3d SidePoint(NurbsSurface s, int side, double t)
    {
      var du = s.Domain(0); var dv = s.Domain(1);
      switch (side)
      {
        case 0: return s.PointAt(du.ParameterAt(t), dv.T0);
        case 1: return s.PointAt(du.T1, dv.ParameterAt(t));
        case 2: return s.PointAt(du.ParameterAt(t), dv.T1);
        default: return s.PointAt(du.T0, dv.ParameterAt(t));
      }
    }

    /// <summary>Moves the surface onto every target; false when there is no surface or no target.</summary>
    public bool Solve()
    {
      if (m_surface == null || m_constraints.Count == 0) return false;
      var result = (NurbsSurface)m_surface.Duplicate();
      int nu = result.PointCountU, nv = result.PointCountV;
      foreach (var (target, continuity) in m_constraints)
      {
        var td = target.Domain;
        Point3d Target(double s, bool reversed) => target.PointAt(td.ParameterAt(reversed ? 1 - s : s));
        // The side (and direction) whose points lie nearest the target.
        int side = 0; bool rev = false; double best = double.MaxValue;
        for (int k = 0; k < 4; k++)
          foreach (bool r in new[] { false, true })
          {
            double d = 0;
            for (int i = 0; i <= 8; i++) d += SidePoint(result, k, i / 8.0).DistanceTo(Target(i / 8.0, r));
            if (d < best) { best = d; side = k; rev = r; }
          }
        bool alongU = side == 0 || side == 2;
        var dom = result.Domain(alongU ? 0 : 1);
        var greville = BSplineFit.Greville(alongU ? result.m_knots_u : result.m_knots_v, alongU ? result.m_order_u : result.m_order_v);
        int rowLength = alongU ? nu : nv, rowCount = alongU ? nv : nu;
        // The opposite side's control points stay where they are.
        int rows = Math.Max(1, Math.Min(rowCount - 1, continuity == EdgeContinuityOption.G0 ? 1 : continuity == EdgeContinuityOption.G1 ? 2 : 3));
        for (int pass = 0; pass < 8; pass++)
          for (int j = 0; j < rowLength; j++)
          {
            double s = dom.NormalizedParameterAt(greville[j]);
            var delta = Target(s, rev) - SidePoint(result, side, s);
            for (int r = 0; r < rows; r++)
            {
              int i = alongU ? j : (side == 1 ? nu - 1 - r : r);
              int k = alongU ? (side == 0 ? r : nv - 1 - r) : j;
              var cv = result.m_cv[i, k];
              result.m_cv[i, k] = new Point4d(cv.X + delta.X * cv.W, cv.Y + delta.Y * cv.W, cv.Z + delta.Z * cv.W, cv.W);
            }
          }
      }
      LastResultSurface = result;
      return true;
    }
  }
}
