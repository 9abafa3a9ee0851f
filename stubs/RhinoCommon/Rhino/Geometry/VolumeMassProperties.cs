// Stand-in for the host's volume mass properties: volume and volume centroid of closed meshes and breps,
// from the divergence theorem over their triangles and the curved surfaces of brep faces.
using System;
using System.Collections.Generic;
using System.Linq;

namespace Rhino.Geometry
{
  public sealed class VolumeMassProperties : IDisposable
  {
    VolumeMassProperties(double volume, Point3d centroid) { Volume = volume; Centroid = centroid; }

    public double Volume { get; }
    public double VolumeError => 0.0;
    public Point3d Centroid { get; }
    public Vector3d CentroidError => Vector3d.Zero;
    public void Dispose() { }

    /// <summary>The second moments (integrals of x², y², z² over the volume) about the world origin.</summary>
    Vector3d m_originSecond;
    /// <summary>Second moments about the centroid (parallel axis theorem).</summary>
    public Vector3d CentroidCoordinatesSecondMoments => new Vector3d(m_originSecond.X - Volume * Centroid.X * Centroid.X, m_originSecond.Y - Volume * Centroid.Y * Centroid.Y, m_originSecond.Z - Volume * Centroid.Z * Centroid.Z);
    public Vector3d CentroidCoordinatesSecondMomentsError => Vector3d.Zero;
    /// <summary>Moments of inertia about the axes through the centroid.</summary>
    public Vector3d CentroidCoordinatesMomentsOfInertia { get { var m = CentroidCoordinatesSecondMoments; return new Vector3d(m.Y + m.Z, m.Z + m.X, m.X + m.Y); } }
    public Vector3d CentroidCoordinatesMomentsOfInertiaError => Vector3d.Zero;
    public Vector3d CentroidCoordinatesRadiiOfGyration { get { var i = CentroidCoordinatesMomentsOfInertia; return new Vector3d(Math.Sqrt(Math.Max(0, i.X) / Volume), Math.Sqrt(Math.Max(0, i.Y) / Volume), Math.Sqrt(Math.Max(0, i.Z) / Volume)); } }

    static VolumeMassProperties FromTriangles(IEnumerable<(Point3d a, Point3d b, Point3d c)> triangles, IEnumerable<(Surface surface, bool reversed)> surfaces = null)
    {
      double v = 0, x = 0, y = 0, z = 0;
      Vector3d second = Vector3d.Zero;
      foreach (var t in triangles)
      {
        // signed volume of the tetrahedron (origin, a, b, c)
        double tv = (t.a.X * (t.b.Y * t.c.Z - t.b.Z * t.c.Y) - t.a.Y * (t.b.X * t.c.Z - t.b.Z * t.c.X) + t.a.Z * (t.b.X * t.c.Y - t.b.Y * t.c.X)) / 6.0;
        v += tv;
        x += tv * (t.a.X + t.b.X + t.c.X) / 4; y += tv * (t.a.Y + t.b.Y + t.c.Y) / 4; z += tv * (t.a.Z + t.b.Z + t.c.Z) / 4;
        // the tetrahedron's second moments: (volume / 20) (sum of the squared corners + square of their sum)
        double sx = t.a.X + t.b.X + t.c.X, sy = t.a.Y + t.b.Y + t.c.Y, sz = t.a.Z + t.b.Z + t.c.Z;
        second += new Vector3d(t.a.X * t.a.X + t.b.X * t.b.X + t.c.X * t.c.X + sx * sx, t.a.Y * t.a.Y + t.b.Y * t.b.Y + t.c.Y * t.c.Y + sy * sy, t.a.Z * t.a.Z + t.b.Z * t.b.Z + t.c.Z * t.c.Z + sz * sz) * (tv / 20.0);
      }
      // a surface adds, as the triangles do, the cone from the origin over it: the integrals over its domain (two-point
      // Gauss rule on a grid of cells) of q / 3, x q / 4 and x² q / 5, q = p.(Su x Sv) (turned over for a reversed face)
      const int n = 32;
      double g = 0.5 / Math.Sqrt(3);
      foreach (var (surface, reversed) in surfaces ?? Enumerable.Empty<(Surface, bool)>())
      {
        Interval du = surface.Domain(0), dv = surface.Domain(1);
        double cell = du.Length * dv.Length / (4.0 * n * n) * (reversed ? -1 : 1);
        for (int i = 0; i < n; i++)
          for (int j = 0; j < n; j++)
            foreach (var a in new[] { -g, g })
              foreach (var b in new[] { -g, g })
              {
                if (!surface.Evaluate(du.ParameterAt((i + 0.5 + a) / n), dv.ParameterAt((j + 0.5 + b) / n), 1, out Point3d p, out Vector3d[] d)) continue;
                double q = new Vector3d(p) * Vector3d.CrossProduct(d[0], d[1]) * cell;
                v += q / 3; x += p.X * q / 4; y += p.Y * q / 4; z += p.Z * q / 4;
                second += new Vector3d(p.X * p.X, p.Y * p.Y, p.Z * p.Z) * (q / 5);
              }
      }
      if (v == 0) return null;
      var c = new Point3d(x / v, y / v, z / v);
      return new VolumeMassProperties(Math.Abs(v), c) { m_originSecond = v < 0 ? -second : second };
    }
    public static VolumeMassProperties Compute(Mesh mesh)
    {
      if (mesh == null || !mesh.IsClosed) return null;
      var tris = new List<(Point3d, Point3d, Point3d)>();
      foreach (var f in mesh.m_faces)
      {
        Point3d a = mesh.m_vertices[f.A], b = mesh.m_vertices[f.B], c = mesh.m_vertices[f.C];
        tris.Add((a, b, c));
        if (f.IsQuad) tris.Add((a, c, mesh.m_vertices[f.D]));
      }
      return FromTriangles(tris);
    }
    public static VolumeMassProperties Compute(Brep brep)
    {
      if (brep == null || !brep.IsSolid) return null;
      // a face that keeps a curved surface is measured on the surface, the others on their polygon
      var curved = brep.m_face_surfaces.Where(f => f.Key < brep.m_faces.Count && !f.Value.IsPlanar()).ToDictionary(f => f.Key, f => f.Value);
      var tris = new List<(Point3d, Point3d, Point3d)>();
      foreach (var f in brep.m_faces.Where((f, k) => !curved.ContainsKey(k))) for (int i = 1; i + 1 < f.Count; i++) tris.Add((f[0], f[i], f[i + 1]));
      return FromTriangles(tris, curved.Select(f => (f.Value, brep.m_reversed_faces.Contains(f.Key))));
    }
    public static VolumeMassProperties Compute(Surface surface) { var b = surface?.ToBrep(); return b == null ? null : Compute(b); }
  }
}
