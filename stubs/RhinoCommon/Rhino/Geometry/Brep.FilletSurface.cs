// Stand-in for the host's fillet and chamfer surfaces between faces. It builds the simple case for
// real: two planar faces meeting along a line, where the rolling-ball fillet is the tangent arc swept
// along the line (faceted into strips) and the chamfer the ruled strip between the set-back lines;
// the faces are trimmed back to the fillet. Anything else (curved faces, deformable and G2 blends)
// fails.
using System;
using System.Collections.Generic;
using System.Linq;

namespace Rhino.Geometry
{
  public partial class Brep
  {
    /// <summary>
    /// The fillet between the two faces, on the side of each face given by its pick point (the part of
    /// each face that is kept); false when it cannot be made.
    /// </summary>
    public static bool CreateFilletSurface(BrepFace face0, Point2d uv0, BrepFace face1, Point2d uv1, FilletSurfaceSettings settings, out FilletSurfaceResults results)
    {
      results = new FilletSurfaceResults();
      if (face0 == null || face1 == null || settings == null) return false;
      if (settings.Type != FilletSurfaceSettings.Kind.RationalArc && settings.Type != FilletSurfaceSettings.Kind.Chamfer) return false;
      double tol = Math.Max(settings.Tolerance, RhinoMath.SqrtEpsilon);
      if (!face0.TryGetPlane(out Plane pl0, tol) || !face1.TryGetPlane(out Plane pl1, tol)) return false;
      Point3d s0 = face0.PointAt(uv0.X, uv0.Y), s1 = face1.PointAt(uv1.X, uv1.Y);
      if (!FilletFrame(pl0, pl1, s0, s1, out Point3d p, out Vector3d d, out Vector3d m0, out Vector3d m1, out Vector3d u0, out Vector3d u1)) return false;

      Point3d t0, t1;
      List<Point3d> profile;
      if (settings.Type == FilletSurfaceSettings.Kind.Chamfer)
      {
        if (!(settings.Radius0 > 0) || !(settings.Radius1 > 0)) return false;
        t0 = p + u0 * settings.Radius0;
        t1 = p + u1 * settings.Radius1;
        profile = new List<Point3d> { t0, t1 };
      }
      else
      {
        double r = settings.Radius0;
        double k = m0 * m1;
        if (!(r > 0) || 1 + k < RhinoMath.SqrtEpsilon) return false;
        // the ball's centre is r from both planes, on the side of each where the other face is kept
        var c = p + (m0 + m1) * (r / (1 + k));
        t0 = c - m0 * r;
        t1 = c - m1 * r;
        profile = ArcProfile(c, -m0, -m1, r);
      }
      // the tangent lines must lie on the kept side of each face
      if ((t0 - p) * u0 <= tol || (t1 - p) * u1 <= tol) return false;

      // along the line, the fillet runs where both faces are
      var span = LoopExtent(face0, p, d);
      var span1 = LoopExtent(face1, p, d);
      var along = new Interval(Math.Max(span.Min, span1.Min), Math.Min(span.Max, span1.Max));
      if (along.Max - along.Min <= tol) return false;
      // and the tangent lines lie on the faces: a radius too large for them fails
      if (!OnFace(face0, t0 + d * along.Mid, tol) || !OnFace(face1, t1 + d * along.Mid, tol)) return false;

      results.Fillets = new[] { SweepProfile(profile, d, along) };
      if (settings.Trim)
      {
        if (ReferenceEquals(face0.Brep, face1.Brep))
        {
          var both = TrimFace(face0.Brep, face0.FaceIndex, t0, u0);
          both = both == null ? null : TrimFace(both, face1.FaceIndex, t1, u1);
          if (both == null) return false;
          results.OutBreps0 = new[] { both };
        }
        else
        {
          var b0 = TrimFace(face0.Brep, face0.FaceIndex, t0, u0);
          var b1 = TrimFace(face1.Brep, face1.FaceIndex, t1, u1);
          if (b0 == null || b1 == null) return false;
          results.OutBreps0 = new[] { b0 };
          results.OutBreps1 = new[] { b1 };
        }
      }
      return true;
    }

    /// <summary>
    /// The fillet between a face and a curve: the ball of the radius rests on the face and touches the
    /// curve. Built for a planar face and a straight curve running level with it, within the ball's
    /// reach; false otherwise.
    /// </summary>
    public static bool CreateFilletSurfaceCurve(BrepFace face, Point2d uv, Curve curve, double curveParameter, FilletSurfaceSettings settings, out FilletSurfaceResults results)
    {
      results = new FilletSurfaceResults();
      if (face == null || curve == null || settings == null || settings.Type != FilletSurfaceSettings.Kind.RationalArc) return false;
      double tol = Math.Max(settings.Tolerance, RhinoMath.SqrtEpsilon);
      double r = settings.Radius0;
      if (!(r > 0) || !face.TryGetPlane(out Plane pl, tol) || !curve.IsLinear(tol)) return false;
      Point3d a = curve.PointAtStart, b = curve.PointAtEnd;
      var d = b - a;
      if (!d.Unitize()) return false;
      var n = pl.ZAxis;
      double h = pl.DistanceTo(a);
      if (Math.Abs(h - pl.DistanceTo(b)) > tol || Math.Abs(h) <= tol || Math.Abs(h) > 2 * r) return false;
      if (h < 0) { n = -n; h = -h; }
      var g = pl.ClosestPoint(a);
      // across the curve, towards the picked part of the face
      var s = face.PointAt(uv.X, uv.Y);
      var w = (s - g) - d * ((s - g) * d);
      if (!w.Unitize()) return false;
      var c = g + w * Math.Sqrt(h * (2 * r - h)) + n * r;
      var t0 = c - n * r;
      var q = g + n * h;
      var profile = ArcProfile(c, t0 - c, q - c, r);
      var span = LoopExtent(face, g, d);
      double ca = (a - g) * d, cb = (b - g) * d;
      var along = new Interval(Math.Max(span.Min, Math.Min(ca, cb)), Math.Min(span.Max, Math.Max(ca, cb)));
      if (along.Max - along.Min <= tol || !OnFace(face, t0 + d * along.Mid, tol)) return false;
      results.Fillets = new[] { SweepProfile(profile, d, along) };
      if (settings.Trim)
      {
        var b0 = TrimFace(face.Brep, face.FaceIndex, t0, w);
        if (b0 == null) return false;
        results.OutBreps0 = new[] { b0 };
      }
      return true;
    }

    /// <summary>
    /// The frame of a fillet between two planes: a point p on their line, its direction d, the normals
    /// m0, m1 of each plane turned towards the other face's kept part, and the directions u0, u1 in
    /// each plane from the line towards the kept part of that face (through its pick point).
    /// </summary>
    internal static bool FilletFrame(Plane pl0, Plane pl1, Point3d s0, Point3d s1, out Point3d p, out Vector3d d, out Vector3d m0, out Vector3d m1, out Vector3d u0, out Vector3d u1)
    {
      p = Point3d.Unset; m0 = m1 = u0 = u1 = Vector3d.Zero;
      Vector3d n0 = pl0.ZAxis, n1 = pl1.ZAxis;
      d = Vector3d.CrossProduct(n0, n1);
      if (d.Length <= RhinoMath.SqrtEpsilon || !d.Unitize()) return false;
      double h0 = n0 * (pl0.Origin - Point3d.Origin), h1 = n1 * (pl1.Origin - Point3d.Origin), k = n0 * n1;
      p = Point3d.Origin + (n0 * (h0 - h1 * k) + n1 * (h1 - h0 * k)) / (1 - k * k);
      double side0 = n0 * (s1 - pl0.Origin), side1 = n1 * (s0 - pl1.Origin);
      if (Math.Abs(side0) <= RhinoMath.SqrtEpsilon || Math.Abs(side1) <= RhinoMath.SqrtEpsilon) return false;
      m0 = side0 > 0 ? n0 : -n0;
      m1 = side1 > 0 ? n1 : -n1;
      var v0 = s0 - p; u0 = v0 - d * (v0 * d);
      var v1 = s1 - p; u1 = v1 - d * (v1 * d);
      return u0.Unitize() && u1.Unitize();
    }

    /// <summary>Points of the arc about c from direction e0 to direction e1 (the shorter way), of radius r.</summary>
    internal static List<Point3d> ArcProfile(Point3d c, Vector3d e0, Vector3d e1, double r)
    {
      e0.Unitize(); e1.Unitize();
      double angle = Vector3d.VectorAngle(e0, e1);
      int segments = Math.Max(2, (int)Math.Ceiling(angle / (Math.PI / 24)));
      var points = new List<Point3d>();
      for (int i = 0; i <= segments; i++)
      {
        double a = angle * i / segments;
        var v = Math.Abs(Math.Sin(angle)) < RhinoMath.SqrtEpsilon ? e0 : (e0 * Math.Sin(angle - a) + e1 * Math.Sin(a)) / Math.Sin(angle);
        points.Add(c + v * r);
      }
      return points;
    }

    /// <summary>The profile swept along d over the span: one strip of quads between neighbouring profile points.</summary>
    internal static Brep SweepProfile(IList<Point3d> profile, Vector3d d, Interval along)
    {
      var brep = new Brep();
      for (int i = 0; i + 1 < profile.Count; i++)
        brep.m_faces.Add(new List<Point3d> { profile[i] + d * along.Min, profile[i + 1] + d * along.Min, profile[i + 1] + d * along.Max, profile[i] + d * along.Max });
      return brep;
    }

    /// <summary>The span of the face's corners along d, measured from p.</summary>
    internal static Interval LoopExtent(BrepFace face, Point3d p, Vector3d d)
    {
      var values = face.Brep.m_faces[face.FaceIndex].Select(q => (q - p) * d).ToList();
      return new Interval(values.Min(), values.Max());
    }

    internal static bool OnFace(BrepFace face, Point3d point, double tol)
    {
      // a planar face's parameters are those of its plane
      if (!face.TryGetPlane(out Plane plane, tol) || Math.Abs(plane.DistanceTo(point)) > tol) return false;
      plane.ClosestParameter(point, out double u, out double v);
      return face.IsPointOnFace(u, v) != PointFaceRelation.Exterior;
    }

    /// <summary>A copy of the brep with the face cut at the line through the point, keeping the part the direction points to; null when nothing is left.</summary>
    internal static Brep TrimFace(Brep brep, int faceIndex, Point3d at, Vector3d keep)
    {
      var poly = brep.m_faces[faceIndex];
      var kept = new List<Point3d>();
      for (int i = 0; i < poly.Count; i++)
      {
        Point3d a = poly[i], b = poly[(i + 1) % poly.Count];
        double da = (a - at) * keep, db = (b - at) * keep;
        if (da >= 0) kept.Add(a);
        if ((da > 0 && db < 0) || (da < 0 && db > 0)) kept.Add(a + (b - a) * (da / (da - db)));
      }
      if (kept.Count < 3 || PolygonNormal(kept).Length <= RhinoMath.SqrtEpsilon) return null;
      var result = new Brep(brep.m_faces);
      result.m_faces[faceIndex] = kept;
      return result;
    }
  }
}
