// Stand-in for the host's area mass properties: area and area centroid of curves, meshes, breps and surfaces,
// from their triangles (curves: a fan of triangles over points sampled along the closed planar curve).
using System;
using System.Collections.Generic;
using System.Linq;

namespace Rhino.Geometry
{
  public sealed class AreaMassProperties : IDisposable
  {
    AreaMassProperties(double area, Point3d centroid) { Area = area; Centroid = centroid; }

    public double Area { get; private set; }
    /// <summary>
    /// The error values of this stub, here and for the centroid, the second moments and the moments
    /// of inertia, are always zero, whereas RhinoCommon reports estimated error bounds from its
    /// integration.
    /// </summary>
    public double AreaError => 0.0;
    public Point3d Centroid { get; private set; }
    public Vector3d CentroidError => Vector3d.Zero;
    /// <summary>
    /// Does nothing here; in RhinoCommon Dispose releases the native object behind the properties.
    /// </summary>
    public void Dispose() { }

    /// <summary>The second moments (integrals of x², y², z² over the area) about the world origin.</summary>
    Vector3d m_originSecond;
    static Vector3d TriangleSecond(Point3d a, Point3d b, Point3d c, double area)
    {
      Point3d s = new Point3d(a.X + b.X + c.X, a.Y + b.Y + c.Y, a.Z + b.Z + c.Z);
      return new Vector3d(a.X * a.X + b.X * b.X + c.X * c.X + s.X * s.X, a.Y * a.Y + b.Y * b.Y + c.Y * c.Y + s.Y * s.Y, a.Z * a.Z + b.Z * b.Z + c.Z * c.Z + s.Z * s.Z) * (area / 12.0);
    }
    /// <summary>Second moments about the centroid (parallel axis theorem).</summary>
    public Vector3d CentroidCoordinatesSecondMoments => new Vector3d(m_originSecond.X - Area * Centroid.X * Centroid.X, m_originSecond.Y - Area * Centroid.Y * Centroid.Y, m_originSecond.Z - Area * Centroid.Z * Centroid.Z);
    public Vector3d CentroidCoordinatesSecondMomentsError => Vector3d.Zero;
    /// <summary>Moments of inertia about the axes through the centroid.</summary>
    public Vector3d CentroidCoordinatesMomentsOfInertia { get { var m = CentroidCoordinatesSecondMoments; return new Vector3d(m.Y + m.Z, m.Z + m.X, m.X + m.Y); } }
    public Vector3d CentroidCoordinatesMomentsOfInertiaError => Vector3d.Zero;
    public Vector3d CentroidCoordinatesRadiiOfGyration { get { var i = CentroidCoordinatesMomentsOfInertia; return new Vector3d(Math.Sqrt(Math.Max(0, i.X) / Area), Math.Sqrt(Math.Max(0, i.Y) / Area), Math.Sqrt(Math.Max(0, i.Z) / Area)); } }

    /// <summary>The properties of the weighted union: areas and second moments add with their weights, the centroid is the weighted mean.</summary>
    public static AreaMassProperties WeightedSum(IEnumerable<AreaMassProperties> massProperties, IEnumerable<double> weights)
    {
      var mps = massProperties.ToArray(); var ws = weights.ToArray();
      if (mps.Length == 0 || mps.Length != ws.Length || mps.Any(m => m == null)) return null;
      var result = new AreaMassProperties(0, Point3d.Origin);
      for (int i = 0; i < mps.Length; i++) result.Add(mps[i], ws[i]);
      return result;
    }
    /// <summary>Adds the other properties to these (as of the union of both).</summary>
    public bool Sum(AreaMassProperties summand)
    {
      if (summand == null) return false;
      Add(summand, 1.0);
      return true;
    }
    void Add(AreaMassProperties other, double weight)
    {
      double a = Area + weight * other.Area;
      if (a != 0)
        Centroid = new Point3d((Area * Centroid.X + weight * other.Area * other.Centroid.X) / a, (Area * Centroid.Y + weight * other.Area * other.Centroid.Y) / a, (Area * Centroid.Z + weight * other.Area * other.Centroid.Z) / a);
      Area = a;
      m_originSecond += other.m_originSecond * weight;
    }

    /// <summary>Area and centroid of triangles; the area is the sum of the triangles' areas.</summary>
    static AreaMassProperties FromTriangles(IEnumerable<(Point3d a, Point3d b, Point3d c)> triangles)
    {
      double total = 0, x = 0, y = 0, z = 0;
      Vector3d second = Vector3d.Zero;
      foreach (var t in triangles)
      {
        double ar = 0.5 * Vector3d.CrossProduct(t.b - t.a, t.c - t.a).Length;
        total += ar;
        x += ar * (t.a.X + t.b.X + t.c.X) / 3; y += ar * (t.a.Y + t.b.Y + t.c.Y) / 3; z += ar * (t.a.Z + t.b.Z + t.c.Z) / 3;
        second += TriangleSecond(t.a, t.b, t.c, ar);
      }
      if (total <= 0) return null;
      return new AreaMassProperties(total, new Point3d(x / total, y / total, z / total)) { m_originSecond = second };
    }
    static AreaMassProperties FromPolygons(IEnumerable<IList<Point3d>> polygons)
    {
      double total = 0, x = 0, y = 0, z = 0;
      Vector3d second = Vector3d.Zero;
      foreach (var pts in polygons)
      {
        var n = Brep.PolygonNormal(pts);
        if (!n.Unitize()) continue;
        for (int i = 1; i + 1 < pts.Count; i++)
        {
          Point3d a = pts[0], b = pts[i], c = pts[i + 1];
          double ar = 0.5 * (Vector3d.CrossProduct(b - a, c - a) * n);
          total += ar;
          x += ar * (a.X + b.X + c.X) / 3; y += ar * (a.Y + b.Y + c.Y) / 3; z += ar * (a.Z + b.Z + c.Z) / 3;
          second += TriangleSecond(a, b, c, ar);
        }
      }
      if (total <= 0) return null;
      return new AreaMassProperties(total, new Point3d(x / total, y / total, z / total)) { m_originSecond = second };
    }

    public static AreaMassProperties Compute(Curve closedPlanarCurve) { return Compute(closedPlanarCurve, RhinoMath.ZeroTolerance); }
    public static AreaMassProperties Compute(Curve closedPlanarCurve, double planarTolerance)
    {
      if (closedPlanarCurve == null || !closedPlanarCurve.IsClosed || !closedPlanarCurve.TryGetPlane(out _, Math.Max(planarTolerance, RhinoMath.ZeroTolerance))) return null;
      IList<Point3d> pts;
      if (closedPlanarCurve.TryGetPolyline(out Polyline pl)) pts = pl.Take(pl.Count - 1).ToList();
      else { var s = closedPlanarCurve.Sample(1024); s.RemoveAt(s.Count - 1); pts = s; }
      return FromPolygons(new[] { pts });
    }
    /// <summary>The area and centroid of several curves, meshes, breps, surfaces and hatches together.</summary>
    public static AreaMassProperties Compute(IEnumerable<GeometryBase> geometry)
    {
      if (geometry == null) return null;
      var parts = new List<AreaMassProperties>();
      foreach (var g in geometry)
      {
        AreaMassProperties m = null;
        if (g is Curve c) m = Compute(c); else if (g is Mesh me) m = Compute(me); else if (g is Brep b) m = Compute(b);
        else if (g is Extrusion e) m = Compute(e.ToBrep()); else if (g is Surface s) m = Compute(s); else if (g is Hatch h) m = Compute(h);
        if (m != null && m.Area > 0) parts.Add(m);
      }
      double area = parts.Sum(m => m.Area);
      if (parts.Count == 0 || area <= 0) return null;
      var centroid = new Point3d(parts.Sum(m => m.Area * m.Centroid.X) / area, parts.Sum(m => m.Area * m.Centroid.Y) / area, parts.Sum(m => m.Area * m.Centroid.Z) / area);
      var second = new Vector3d(0, 0, 0);
      foreach (var m in parts) second += m.m_originSecond;
      return new AreaMassProperties(area, centroid) { m_originSecond = second };
    }
    /// <summary>As Compute(mesh): the stand-in works out all the quantities together.</summary>
    public static AreaMassProperties Compute(Mesh mesh, bool area, bool firstMoments, bool secondMoments, bool productMoments) { return Compute(mesh); }
    public static AreaMassProperties Compute(Mesh mesh)
    {
      if (mesh == null) return null;
      var tris = new List<(Point3d, Point3d, Point3d)>();
      foreach (var f in mesh.m_faces)
      {
        Point3d a = mesh.m_vertices[f.A], b = mesh.m_vertices[f.B], c = mesh.m_vertices[f.C];
        tris.Add((a, b, c));
        if (f.IsQuad) tris.Add((a, c, mesh.m_vertices[f.D]));
      }
      return FromTriangles(tris);
    }
    /// <summary>A face that keeps a curved surface is measured on the surface, the others on their polygon.</summary>
    public static AreaMassProperties Compute(Brep brep)
    {
      if (brep == null) return null;
      var curved = brep.m_face_surfaces.Where(f => f.Key < brep.m_faces.Count && !f.Value.IsPlanar()).ToDictionary(f => f.Key, f => f.Value);
      var parts = curved.Values.Select(FromSurface).ToList();
      parts.Add(FromPolygons(brep.m_faces.Where((f, i) => !curved.ContainsKey(i)).Select(f => (IList<Point3d>)f)));
      parts.RemoveAll(m => m == null);
      return parts.Count == 0 ? null : WeightedSum(parts, parts.Select(m => 1.0));
    }
    /// <summary>Area, centroid and second moments of the surface: |Su x Sv| integrated over its domain (two-point Gauss rule on a grid of cells).</summary>
    static AreaMassProperties FromSurface(Surface surface)
    {
      const int n = 32;
      double g = 0.5 / Math.Sqrt(3);
      Interval du = surface.Domain(0), dv = surface.Domain(1);
      double cell = Math.Abs(du.Length * dv.Length) / (4.0 * n * n), total = 0, x = 0, y = 0, z = 0;
      Vector3d second = Vector3d.Zero;
      for (int i = 0; i < n; i++)
        for (int j = 0; j < n; j++)
          foreach (var a in new[] { -g, g })
            foreach (var b in new[] { -g, g })
            {
              if (!surface.Evaluate(du.ParameterAt((i + 0.5 + a) / n), dv.ParameterAt((j + 0.5 + b) / n), 1, out Point3d p, out Vector3d[] d)) continue;
              double w = Vector3d.CrossProduct(d[0], d[1]).Length * cell;
              total += w; x += w * p.X; y += w * p.Y; z += w * p.Z;
              second += new Vector3d(p.X * p.X, p.Y * p.Y, p.Z * p.Z) * w;
            }
      if (total <= 0) return null;
      return new AreaMassProperties(total, new Point3d(x / total, y / total, z / total)) { m_originSecond = second };
    }
    public static AreaMassProperties Compute(Surface surface)
    {
      if (surface == null) return null;
      var brep = surface.ToBrep();
      if (brep != null) return Compute(brep);
      return Compute(Mesh.CreateFromSurface(surface));
    }
    public static AreaMassProperties Compute(Hatch hatch)
    {
      if (hatch == null) return null;
      var outer = hatch.Get3dCurves(true).Select(c => Compute(c)).Where(m => m != null).ToList();
      var inner = hatch.Get3dCurves(false).Select(c => Compute(c)).Where(m => m != null).ToList();
      double area = outer.Sum(m => m.Area) - inner.Sum(m => m.Area);
      if (area <= 0) return null;
      double x = outer.Sum(m => m.Area * m.Centroid.X) - inner.Sum(m => m.Area * m.Centroid.X);
      double y = outer.Sum(m => m.Area * m.Centroid.Y) - inner.Sum(m => m.Area * m.Centroid.Y);
      double z = outer.Sum(m => m.Area * m.Centroid.Z) - inner.Sum(m => m.Area * m.Centroid.Z);
      var second = new Vector3d(0, 0, 0);
      foreach (var m in outer) second += m.m_originSecond;
      foreach (var m in inner) second -= m.m_originSecond;
      return new AreaMassProperties(area, new Point3d(x / area, y / area, z / area)) { m_originSecond = second };
    }
  }
}
