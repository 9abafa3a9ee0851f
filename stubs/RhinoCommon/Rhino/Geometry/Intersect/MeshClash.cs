// Stand-in for the host's mesh clash search: pairs of mesh objects from two sets that come within a distance
// of each other, found from the closest points of their triangles.
using System;
using System.Collections.Generic;
using System.Linq;

namespace Rhino.Geometry.Intersect
{
  public class MeshClash
  {
    MeshClash() { }
    public DocObjects.RhinoObject ObjectA { get; private set; }
    public DocObjects.RhinoObject ObjectB { get; private set; }
    public Mesh MeshA { get; private set; }
    public Mesh MeshB { get; private set; }
    /// <summary>The point halfway between the closest points of the two meshes.</summary>
    public Point3d ClashPoint { get; private set; }
    /// <summary>Half the distance between the closest points (0 where the meshes touch or cross).</summary>
    public double ClashRadius { get; private set; }

    /// <summary>One event for each pair of an object of setA and an object of setB whose meshes come within the distance.</summary>
    public static MeshClash[] Search(IEnumerable<DocObjects.RhinoObject> setA, IEnumerable<DocObjects.RhinoObject> setB, double distance)
    {
      var events = new List<MeshClash>();
      foreach (var a in setA ?? Enumerable.Empty<DocObjects.RhinoObject>())
        foreach (var b in setB ?? Enumerable.Empty<DocObjects.RhinoObject>())
        {
          if (a == null || b == null || a == b || !(a.Geometry is Mesh ma) || !(b.Geometry is Mesh mb)) continue;
          if (!Closest(ma, mb, distance, out Point3d pa, out Point3d pb)) continue;
          events.Add(new MeshClash { ObjectA = a, ObjectB = b, MeshA = ma, MeshB = mb, ClashPoint = 0.5 * (pa + pb), ClashRadius = 0.5 * pa.DistanceTo(pb) });
        }
      return events.ToArray();
    }

    static IEnumerable<Point3d[]> Triangles(Mesh mesh)
    {
      foreach (var f in mesh.m_faces)
      {
        yield return new[] { mesh.m_vertices[f.A], mesh.m_vertices[f.B], mesh.m_vertices[f.C] };
        if (f.IsQuad) yield return new[] { mesh.m_vertices[f.A], mesh.m_vertices[f.C], mesh.m_vertices[f.D] };
      }
    }

    /// <summary>The closest points of the two meshes when they are no farther apart than the distance.</summary>
    static bool Closest(Mesh a, Mesh b, double distance, out Point3d pa, out Point3d pb)
    {
      pa = pb = Point3d.Unset;
      double best = double.MaxValue;
      var tb = Triangles(b).ToArray();
      var boxes = tb.Select(t => new BoundingBox(t)).ToArray();
      foreach (var ta in Triangles(a))
      {
        var box = new BoundingBox(ta);
        box.Inflate(distance);
        for (int j = 0; j < tb.Length; j++)
        {
          if (!BoundingBox.Intersection(box, boxes[j]).IsValid) continue;
          double d = TriangleDistance(ta, tb[j], out Point3d qa, out Point3d qb);
          if (d < best) { best = d; pa = qa; pb = qb; }
        }
      }
      return best <= distance;
    }

    static double TriangleDistance(Point3d[] s, Point3d[] t, out Point3d ps, out Point3d pt)
    {
      // Crossing triangles touch where an edge of one passes through the other.
      for (int k = 0; k < 3; k++)
      {
        if (SegmentTriangle(s[k], s[(k + 1) % 3], t, out Point3d x)) { ps = pt = x; return 0; }
        if (SegmentTriangle(t[k], t[(k + 1) % 3], s, out x)) { ps = pt = x; return 0; }
      }
      double best = double.MaxValue; ps = pt = Point3d.Unset;
      for (int k = 0; k < 3; k++)
      {
        var q = ClosestPointUtil.OnTriangle(s[k], t[0], t[1], t[2], out _, out _, out _);
        if (q.DistanceTo(s[k]) < best) { best = q.DistanceTo(s[k]); ps = s[k]; pt = q; }
        q = ClosestPointUtil.OnTriangle(t[k], s[0], s[1], s[2], out _, out _, out _);
        if (q.DistanceTo(t[k]) < best) { best = q.DistanceTo(t[k]); ps = q; pt = t[k]; }
        for (int m = 0; m < 3; m++)
        {
          var la = new Line(s[k], s[(k + 1) % 3]); var lb = new Line(t[m], t[(m + 1) % 3]);
          if (!Intersection.LineLine(la, lb, out double u, out double v, 0, true)) continue;
          var a = la.PointAt(u); var b = lb.PointAt(v);
          if (a.DistanceTo(b) < best) { best = a.DistanceTo(b); ps = a; pt = b; }
        }
      }
      return best;
    }

    /// <summary>Where the segment passes through the triangle (Moller-Trumbore).</summary>
    static bool SegmentTriangle(Point3d p0, Point3d p1, Point3d[] t, out Point3d hit)
    {
      hit = Point3d.Unset;
      var dir = p1 - p0; var e1 = t[1] - t[0]; var e2 = t[2] - t[0];
      var h = Vector3d.CrossProduct(dir, e2);
      double det = e1 * h;
      if (Math.Abs(det) < 1e-14) return false;
      double inv = 1.0 / det;
      var sv = p0 - t[0];
      double u = inv * (sv * h);
      if (u < 0 || u > 1) return false;
      var q = Vector3d.CrossProduct(sv, e1);
      double v = inv * (dir * q);
      if (v < 0 || u + v > 1) return false;
      double r = inv * (e2 * q);
      if (r < 0 || r > 1) return false;
      hit = p0 + dir * r;
      return true;
    }
  }
}
