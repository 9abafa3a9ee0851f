// Stand-in for the host's fillet from a rail curve on a face to a second face. Built for planar faces
// and a straight rail on the first face running level with the second face: the arc tangent to the
// first face along the rail and to the second face, swept along the rail. Other input is not
// initialized; the polynomial and G2 blends are not modelled (false).
using System;
using System.Collections.Generic;

namespace Rhino.Geometry
{
  public class SurfaceToRailFillet
  {
    readonly BrepFace m_face0, m_face1;
    readonly double m_tol;
    readonly bool m_ok;
    Point3d m_t0, m_t1;
    Vector3d m_d, m_u0, m_u1;
    Interval m_along;
    List<Point3d> m_profile;

    public SurfaceToRailFillet(BrepFace face0, Curve rail, BrepFace face1, Point2d face1Parameter, double tolerance)
    {
      m_face0 = face0; m_face1 = face1;
      m_tol = Math.Max(tolerance, RhinoMath.SqrtEpsilon);
      m_ok = Setup(rail, face1Parameter);
    }

    bool Setup(Curve rail, Point2d uv1)
    {
      if (m_face0 == null || m_face1 == null || rail == null || !rail.IsLinear(m_tol)) return false;
      if (!m_face0.TryGetPlane(out Plane pl0, m_tol) || !m_face1.TryGetPlane(out Plane pl1, m_tol)) return false;
      Point3d a = rail.PointAtStart, b = rail.PointAtEnd;
      // the rail lies on the first face and runs level with the second one
      if (Math.Abs(pl0.DistanceTo(a)) > m_tol || Math.Abs(pl0.DistanceTo(b)) > m_tol) return false;
      if (Math.Abs(pl1.DistanceTo(a) - pl1.DistanceTo(b)) > m_tol) return false;
      var s1 = m_face1.PointAt(uv1.X, uv1.Y);
      var mid = a + (b - a) * 0.5;
      if (!Brep.FilletFrame(pl0, pl1, mid, s1, out Point3d p, out Vector3d d, out Vector3d m0, out Vector3d m1, out Vector3d u0, out Vector3d u1)) return false;
      // the rail's point in the cross section through p
      mid -= d * ((mid - p) * d);
      double k = m0 * m1;
      if (1 - k < RhinoMath.SqrtEpsilon) return false;
      // the ball touching the first face at the rail and the second face
      double r = ((mid - pl1.Origin) * m1) / (1 - k);
      if (!(r > m_tol)) return false;
      var c = mid + m0 * r;
      m_t0 = mid;
      m_t1 = c - m1 * r;
      if ((m_t1 - p) * u1 <= m_tol) return false;
      var span1 = Brep.LoopExtent(m_face1, p, d);
      double ca = (a - p) * d, cb = (b - p) * d;
      m_along = new Interval(Math.Max(span1.Min, Math.Min(ca, cb)), Math.Min(span1.Max, Math.Max(ca, cb)));
      if (m_along.Max - m_along.Min <= m_tol || !Brep.OnFace(m_face1, m_t1 + d * m_along.Mid, m_tol)) return false;
      m_d = d; m_u0 = u0; m_u1 = u1;
      m_profile = Brep.ArcProfile(c, -m0, -m1, r);
      return true;
    }

    public bool IsInitialized() { return m_ok; }

    /// <summary>The first face cut at the rail and the second at the fillet's edge, keeping the parts away from their meeting line.</summary>
    public bool TrimBreps(bool extend, List<Brep> breps0, List<Brep> breps1)
    {
      if (!m_ok) return false;
      if (ReferenceEquals(m_face0.Brep, m_face1.Brep))
      {
        var both = Brep.TrimFace(m_face0.Brep, m_face0.FaceIndex, m_t0, m_u0);
        both = both == null ? null : Brep.TrimFace(both, m_face1.FaceIndex, m_t1, m_u1);
        if (both == null) return false;
        breps0.Add(both);
        return true;
      }
      var b0 = Brep.TrimFace(m_face0.Brep, m_face0.FaceIndex, m_t0, m_u0);
      var b1 = Brep.TrimFace(m_face1.Brep, m_face1.FaceIndex, m_t1, m_u1);
      if (b0 == null || b1 == null) return false;
      breps0.Add(b0);
      breps1.Add(b1);
      return true;
    }

    public bool RationalArcs(int railDegree, bool extend, List<Brep> fillets)
    {
      if (!m_ok) return false;
      fillets.Add(Brep.SweepProfile(m_profile, m_d, m_along));
      return true;
    }

    public bool NonRationalCubic(int railDegree, double tanSlider, bool extend, List<Brep> fillets) { return false; }
    public bool NonRationalQuartic(int railDegree, double tanSlider, double innerSlider, bool extend, List<Brep> fillets) { return false; }
    public bool NonRationalQuintic(int railDegree, double tanSlider, double innerSlider, bool extend, List<Brep> fillets) { return false; }
    public bool G2ChordalQuintic(int railDegree, bool extend, List<Brep> fillets) { return false; }
  }
}
