// Stand-in for the host's meshes of revolved primitives: cones, cylinders, truncated cones and tori.
using System;
using System.Collections.Generic;

namespace Rhino.Geometry
{
  public partial class Mesh
  {
    /// <summary>Rings of (radius, height) profile points around the plane's Z axis; a ring of radius 0 is one point.
    /// Capped ends get a fan around the centre (quads when quadCaps and the count is even).</summary>
    internal static Mesh CreateRevolved(Plane plane, IList<Point2d> profile, int around, bool capStart, bool capEnd, bool quadCaps)
    {
      if (!plane.IsValid || profile == null || profile.Count < 2 || around < 3) return null;
      var m = new Mesh();
      var rings = new List<int[]>();
      foreach (var q in profile)
      {
        if (Math.Abs(q.X) <= RhinoMath.ZeroTolerance)
        {
          m.m_vertices.Add(plane.PointAt(0, 0, q.Y));
          rings.Add(new[] { m.m_vertices.Count - 1 });
          continue;
        }
        var ring = new int[around];
        for (int i = 0; i < around; i++)
        {
          double a = 2 * Math.PI * i / around;
          m.m_vertices.Add(plane.PointAt(q.X * Math.Cos(a), q.X * Math.Sin(a), q.Y));
          ring[i] = m.m_vertices.Count - 1;
        }
        rings.Add(ring);
      }
      for (int j = 0; j + 1 < rings.Count; j++)
      {
        int[] r0 = rings[j], r1 = rings[j + 1];
        for (int i = 0; i < around; i++)
        {
          int i1 = (i + 1) % around;
          if (r0.Length == 1 && r1.Length == 1) continue;
          if (r0.Length == 1) m.Faces.AddFace(r0[0], r1[i1], r1[i]);
          else if (r1.Length == 1) m.Faces.AddFace(r0[i], r0[i1], r1[0]);
          else m.Faces.AddFace(r0[i], r0[i1], r1[i1], r1[i]);
        }
      }
      void Cap(int[] ring, double height, bool reverse)
      {
        if (ring.Length == 1) return;
        m.m_vertices.Add(plane.PointAt(0, 0, height));
        int c = m.m_vertices.Count - 1;
        int step = quadCaps && around % 2 == 0 ? 2 : 1;
        for (int i = 0; i < around; i += step)
        {
          int a = ring[i], b = ring[(i + 1) % around], d = ring[(i + 2) % around];
          if (step == 2) { if (reverse) m.Faces.AddFace(c, d, b, a); else m.Faces.AddFace(c, a, b, d); }
          else { if (reverse) m.Faces.AddFace(c, b, a); else m.Faces.AddFace(c, a, b); }
        }
      }
      if (capStart) Cap(rings[0], profile[0].Y, true);
      if (capEnd) Cap(rings[rings.Count - 1], profile[profile.Count - 1].Y, false);
      m.Normals.ComputeNormals();
      return m;
    }

    static List<Point2d> Segment(Point2d a, Point2d b, int count)
    {
      var list = new List<Point2d>();
      for (int j = 0; j <= count; j++) list.Add(new Point2d(a.X + (b.X - a.X) * j / count, a.Y + (b.Y - a.Y) * j / count));
      return list;
    }

    /// <summary>The cone's side from its base circle to the apex in verticalCount rows, capped at the base when solid.</summary>
    public static Mesh CreateFromCone(Cone cone, int verticalFaces, int aroundFaces, bool solid, bool quadCaps)
    {
      if (!cone.IsValid || verticalFaces < 1) return null;
      // The cone's plane has the apex at its origin and the base at Height along Z.
      var p = cone.Plane;
      return CreateRevolved(p, Segment(new Point2d(cone.Radius, cone.Height), new Point2d(0, 0), verticalFaces), aroundFaces, solid, false, quadCaps);
    }
    public static Mesh CreateFromCone(Cone cone, int verticalFaces, int aroundFaces, bool solid) { return CreateFromCone(cone, verticalFaces, aroundFaces, solid, false); }
    public static Mesh CreateFromCone(Cone cone, int verticalFaces, int aroundFaces) { return CreateFromCone(cone, verticalFaces, aroundFaces, true, false); }

    /// <summary>The cylinder's side in verticalFaces rows, with the ends capped as asked.</summary>
    public static Mesh CreateFromCylinder(Cylinder cylinder, int verticalFaces, int aroundFaces, bool capBottom, bool capTop, bool quadCaps)
    {
      if (!cylinder.IsValid || !cylinder.IsFinite || verticalFaces < 1) return null;
      var profile = Segment(new Point2d(cylinder.Radius, cylinder.Height1), new Point2d(cylinder.Radius, cylinder.Height2), verticalFaces);
      return CreateRevolved(cylinder.BasePlane, profile, aroundFaces, capBottom, capTop, quadCaps);
    }
    public static Mesh CreateFromCylinder(Cylinder cylinder, int verticalFaces, int aroundFaces) { return CreateFromCylinder(cylinder, verticalFaces, aroundFaces, true, true, false); }

    /// <summary>A closed quad grid: aroundFaces along the big circle, verticalFaces around the tube.</summary>
    public static Mesh CreateFromTorus(Torus torus, int verticalFaces, int aroundFaces)
    {
      if (!torus.IsValid || verticalFaces < 3 || aroundFaces < 3) return null;
      var p = torus.Plane;
      var m = new Mesh();
      for (int i = 0; i < aroundFaces; i++)
      {
        double a = 2 * Math.PI * i / aroundFaces;
        for (int j = 0; j < verticalFaces; j++)
        {
          double b = 2 * Math.PI * j / verticalFaces;
          double r = torus.MajorRadius + torus.MinorRadius * Math.Cos(b);
          m.m_vertices.Add(p.PointAt(r * Math.Cos(a), r * Math.Sin(a), torus.MinorRadius * Math.Sin(b)));
        }
      }
      for (int i = 0; i < aroundFaces; i++)
        for (int j = 0; j < verticalFaces; j++)
        {
          int i1 = (i + 1) % aroundFaces, j1 = (j + 1) % verticalFaces;
          m.Faces.AddFace(i * verticalFaces + j, i1 * verticalFaces + j, i1 * verticalFaces + j1, i * verticalFaces + j1);
        }
      m.Normals.ComputeNormals();
      return m;
    }
  }
}
