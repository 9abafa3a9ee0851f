// Stand-in for the host's silhouette computation, for geometry made of planar faces (meshes and
// polygon breps): the edges where the faces turn from one side of the draft angle to the other.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;

namespace Rhino.Geometry
{
  public class Silhouette
  {
    internal Silhouette(Curve curve) { Curve = curve; }
    public Curve Curve { get; }
    /// <summary>
    /// Left Unset on every curve this stub makes, while RhinoCommon reports the component each
    /// silhouette lies on.
    /// </summary>
    public ComponentIndex GeometryComponentIndex { get; internal set; } = ComponentIndex.Unset;
    public SilhouetteType SilhouetteType { get; internal set; } = SilhouetteType.DraftCurve;

    static IEnumerable<(List<Point3d> face, Vector3d normal)> Faces(GeometryBase geometry)
    {
      // Only meshes and polygon breps yield faces here, so ComputeDraftCurve gives an empty array
      // for other geometry, while RhinoCommon also finds draft curves on smooth surfaces and
      // breps.
      if (geometry is Mesh mesh)
        for (int i = 0; i < mesh.Faces.Count; i++) { var f = mesh.FacePoints(i).ToList(); var n = Brep.PolygonNormal(f); n.Unitize(); yield return (f, n); }
      else if (geometry is Brep brep)
        foreach (var f in brep.m_faces) { var n = Brep.PolygonNormal(f); n.Unitize(); yield return (f, n); }
    }

    /// <summary>Edges shared by two faces whose angles to the direction lie on both sides of 90 degrees minus the draft angle.</summary>
    public static Silhouette[] ComputeDraftCurve(GeometryBase geometry, double draftAngle, Vector3d pullDirection, double tolerance, double angleToleranceRadians, CancellationToken cancelToken)
    {
      // tolerance and angleToleranceRadians go unused here, and each result is one straight edge,
      // not joined.
      var dir = pullDirection; dir.Unitize();
      double threshold = Math.PI / 2 - draftAngle;
      var faces = Faces(geometry).ToList();
      var edges = new Dictionary<(Point3d, Point3d), List<int>>();
      for (int fi = 0; fi < faces.Count; fi++)
      {
        var f = faces[fi].face;
        for (int k = 0; k < f.Count; k++)
        {
          var a = f[k]; var b = f[(k + 1) % f.Count];
          var key = a.CompareTo(b) < 0 ? (a, b) : (b, a);
          if (!edges.TryGetValue(key, out var list)) edges[key] = list = new List<int>();
          list.Add(fi);
        }
      }
      var result = new List<Silhouette>();
      foreach (var kv in edges)
      {
        cancelToken.ThrowIfCancellationRequested();
        if (kv.Value.Count != 2) continue;
        double a0 = Vector3d.VectorAngle(faces[kv.Value[0]].normal, dir) - threshold;
        double a1 = Vector3d.VectorAngle(faces[kv.Value[1]].normal, dir) - threshold;
        if (a0 * a1 < 0) result.Add(new Silhouette(new LineCurve(kv.Key.Item1, kv.Key.Item2)));
      }
      return result.ToArray();
    }
    /// <summary>
    /// The outlines of the geometry seen from the viewport: where surfaces turn from facing the
    /// camera to facing away (a 64 x 64 parameter grid, crossings placed on the surface), where
    /// faces of meshes and polygon breps do so (their edges), open edges (Boundary) and, with
    /// Crease, edges whose faces meet at more than the angle tolerance. Pieces are joined.
    /// </summary>
    public static Silhouette[] Compute(GeometryBase geometry, SilhouetteType silhouetteType, DocObjects.ViewportInfo viewport, double tolerance, double angleToleranceRadians, IEnumerable<Plane> clippingPlanes, CancellationToken cancelToken)
    {
      // clippingPlanes goes unused in this stub, while RhinoCommon clips the outlines by those
      // planes.
      if (geometry == null || viewport == null) return new Silhouette[0];
      var dir = viewport.CameraDirection; dir.Unitize();
      var eye = viewport.CameraLocation;
      bool parallel = viewport.IsParallelProjection;
      double Facing(Point3d p, Vector3d n) { var d = parallel ? dir : p - eye; d.Unitize(); return n * d; }
      var pieces = new List<(Curve curve, SilhouetteType type)>();
      if (geometry is Surface srf)
      {
        // A fixed 64 x 64 sampling makes outlines into chains of short lines whose accuracy
        // tolerance does not set, unlike RhinoCommon, which fits silhouette curves to the
        // tolerance.
        const int n = 64;
        var du = srf.Domain(0); var dv = srf.Domain(1);
        var f = new double[n + 1, n + 1];
        for (int i = 0; i <= n; i++)
          for (int j = 0; j <= n; j++)
          {
            double u = du.ParameterAt((double)i / n), v = dv.ParameterAt((double)j / n);
            // No normal at a singular point (a pole): the cells round it give no outline.
            f[i, j] = srf.IsAtSingularity(u, v, false) ? double.NaN : Facing(srf.PointAt(u, v), srf.NormalAt(u, v));
          }
        for (int k = 0; k <= n; k++)
        {
          if (srf.IsSingular(0)) f[k, 0] = double.NaN;
          if (srf.IsSingular(1)) f[n, k] = double.NaN;
          if (srf.IsSingular(2)) f[k, n] = double.NaN;
          if (srf.IsSingular(3)) f[0, k] = double.NaN;
        }
        if ((silhouetteType & SilhouetteType.Tangent) != 0)
          for (int i = 0; i < n; i++)
            for (int j = 0; j < n; j++)
            {
              cancelToken.ThrowIfCancellationRequested();
              if (double.IsNaN(f[i, j]) || double.IsNaN(f[i + 1, j]) || double.IsNaN(f[i + 1, j + 1]) || double.IsNaN(f[i, j + 1])) continue;
              var cross = new List<Point3d>();
              var corners = new[] { (i, j), (i + 1, j), (i + 1, j + 1), (i, j + 1) };
              for (int k = 0; k < 4; k++)
              {
                var (ia, ja) = corners[k]; var (ib, jb) = corners[(k + 1) % 4];
                double fa = f[ia, ja], fb = f[ib, jb];
                if ((fa < 0) == (fb < 0)) continue;
                double s = fa / (fa - fb);
                double u = du.ParameterAt((ia + s * (ib - ia)) / n), v = dv.ParameterAt((ja + s * (jb - ja)) / n);
                cross.Add(srf.PointAt(u, v));
              }
              for (int k = 0; k + 1 < cross.Count; k += 2)
                if (cross[k].DistanceTo(cross[k + 1]) > RhinoMath.ZeroTolerance) pieces.Add((new LineCurve(cross[k], cross[k + 1]), SilhouetteType.Tangent));
            }
        if ((silhouetteType & SilhouetteType.Boundary) != 0)
        {
          // A side that meets the opposite one (a seam) is no boundary.
          bool Meets(int direction)
          {
            for (int k = 0; k <= 8; k++)
            {
              double s = (direction == 0 ? dv : du).ParameterAt(k / 8.0);
              var p = direction == 0 ? srf.PointAt(du.T0, s) : srf.PointAt(s, dv.T0);
              var q = direction == 0 ? srf.PointAt(du.T1, s) : srf.PointAt(s, dv.T1);
              if (p.DistanceTo(q) > Math.Max(tolerance, RhinoMath.SqrtEpsilon)) return false;
            }
            return true;
          }
          if (!srf.IsClosed(1) && !Meets(1)) { pieces.Add((srf.IsoCurve(0, dv.T0), SilhouetteType.Boundary)); pieces.Add((srf.IsoCurve(0, dv.T1), SilhouetteType.Boundary)); }
          if (!srf.IsClosed(0) && !Meets(0)) { pieces.Add((srf.IsoCurve(1, du.T0), SilhouetteType.Boundary)); pieces.Add((srf.IsoCurve(1, du.T1), SilhouetteType.Boundary)); }
          pieces.RemoveAll(x => x.type == SilhouetteType.Boundary && x.curve.GetLength() <= RhinoMath.ZeroTolerance);
        }
      }
      else
      {
        var faces = Faces(geometry).ToList();
        var edges = new Dictionary<(Point3d, Point3d), List<int>>();
        for (int fi = 0; fi < faces.Count; fi++)
        {
          var fp = faces[fi].face;
          for (int k = 0; k < fp.Count; k++)
          {
            var a = fp[k]; var b = fp[(k + 1) % fp.Count];
            if (a.EpsilonEquals(b, RhinoMath.ZeroTolerance)) continue;
            var key = a.CompareTo(b) < 0 ? (a, b) : (b, a);
            if (!edges.TryGetValue(key, out var list)) edges[key] = list = new List<int>();
            list.Add(fi);
          }
        }
        foreach (var kv in edges)
        {
          cancelToken.ThrowIfCancellationRequested();
          var mid = 0.5 * (kv.Key.Item1 + kv.Key.Item2);
          SilhouetteType kind = SilhouetteType.None;
          if (kv.Value.Count == 1) kind = SilhouetteType.Boundary;
          else if (kv.Value.Count == 2)
          {
            var n0 = faces[kv.Value[0]].normal; var n1 = faces[kv.Value[1]].normal;
            if ((Facing(mid, n0) < 0) != (Facing(mid, n1) < 0)) kind = SilhouetteType.Tangent;
            else if (Vector3d.VectorAngle(n0, n1) > angleToleranceRadians) kind = SilhouetteType.Crease;
          }
          // Only Tangent, Boundary and Crease pieces are ever made, so kinds such as Projecting
          // give nothing here, where RhinoCommon can return them.
          if (kind != SilhouetteType.None && (silhouetteType & kind) != 0)
            pieces.Add((new LineCurve(kv.Key.Item1, kv.Key.Item2), kind));
        }
      }
      var result = new List<Silhouette>();
      foreach (var kind in pieces.Select(x => x.type).Distinct())
      {
        var joined = Curve.JoinCurves(pieces.Where(x => x.type == kind).Select(x => x.curve), Math.Max(tolerance, RhinoMath.SqrtEpsilon));
        foreach (var c in joined) result.Add(new Silhouette(c) { SilhouetteType = kind });
      }
      return result.ToArray();
    }

    public static Silhouette[] ComputeDraftCurve(GeometryBase geometry, double draftAngle, Vector3d pullDirection, double tolerance, double angleToleranceRadians)
    {
      return ComputeDraftCurve(geometry, draftAngle, pullDirection, tolerance, angleToleranceRadians, CancellationToken.None);
    }
  }
}
