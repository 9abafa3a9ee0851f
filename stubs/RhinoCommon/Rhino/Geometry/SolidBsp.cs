// Stand-in for the host's solid Boolean engine, for breps of planar polygon faces: binary space
// partitioning of the faces (each face remembers the input it came from), then union, difference
// or intersection by clipping the trees against each other; results split into connected shells.
using System;
using System.Collections.Generic;
using System.Linq;

namespace Rhino.Geometry
{
  /// <summary>
  /// Faces are only flat polygons, cut along the other solid's face planes, and the cut pieces are
  /// never merged back, unlike the host's Boolean engine, which trims the input surfaces.
  /// </summary>
  internal static class SolidBsp
  {
    /// <summary>
    /// A fixed side-of-plane distance in model units whatever the model's size, where the host's
    /// Boolean calls use the tolerance they are given.
    /// </summary>
    internal const double Epsilon = 1e-7;

    internal sealed class Poly
    {
      public List<Point3d> V;
      public Vector3d N;
      public double W;
      public int Source;
      public Poly(List<Point3d> v, int source) { V = v; Source = source; SetPlane(); }
      Poly(List<Point3d> v, Vector3d n, double w, int source) { V = v; N = n; W = w; Source = source; }
      void SetPlane()
      {
        // Newell's normal: robust for any planar polygon.
        var n = Vector3d.Zero;
        for (int i = 0; i < V.Count; i++)
        {
          var a = V[i]; var b = V[(i + 1) % V.Count];
          n.X += (a.Y - b.Y) * (a.Z + b.Z); n.Y += (a.Z - b.Z) * (a.X + b.X); n.Z += (a.X - b.X) * (a.Y + b.Y);
        }
        n.Unitize();
        N = n; W = n * (Vector3d)V[0];
      }
      public bool IsValid => V.Count >= 3 && N.IsValid && !N.IsZero;
      public Poly Clone() { return new Poly(new List<Point3d>(V), N, W, Source); }
      public Poly With(List<Point3d> v) { return new Poly(v, N, W, Source); }
      public void Flip() { V.Reverse(); N = -N; W = -W; }
    }

    const int Coplanar = 0, Front = 1, Back = 2, Spanning = 3;

    static void Split(Vector3d n, double w, Poly p, List<Poly> coFront, List<Poly> coBack, List<Poly> front, List<Poly> back)
    {
      int type = 0;
      var types = new int[p.V.Count];
      for (int i = 0; i < p.V.Count; i++)
      {
        double t = n * (Vector3d)p.V[i] - w;
        int ty = t < -Epsilon ? Back : t > Epsilon ? Front : Coplanar;
        type |= ty; types[i] = ty;
      }
      switch (type)
      {
        case Coplanar: (n * p.N > 0 ? coFront : coBack).Add(p); break;
        case Front: front.Add(p); break;
        case Back: back.Add(p); break;
        default:
          var f = new List<Point3d>(); var b = new List<Point3d>();
          for (int i = 0; i < p.V.Count; i++)
          {
            int j = (i + 1) % p.V.Count;
            int ti = types[i], tj = types[j];
            var vi = p.V[i]; var vj = p.V[j];
            if (ti != Back) f.Add(vi);
            if (ti != Front) b.Add(vi);
            if ((ti | tj) == Spanning)
            {
              double t = (w - n * (Vector3d)vi) / (n * (vj - vi));
              var v = vi + (vj - vi) * t;
              f.Add(v); b.Add(v);
            }
          }
          if (f.Count >= 3) front.Add(p.With(f));
          if (b.Count >= 3) back.Add(p.With(b));
          break;
      }
    }

    internal sealed class Node
    {
      Vector3d m_n; double m_w; bool m_has_plane;
      Node m_front, m_back;
      List<Poly> m_polys = new List<Poly>();

      public Node(IEnumerable<Poly> polys) { Build(polys.ToList()); }

      public void Invert()
      {
        foreach (var p in m_polys) p.Flip();
        m_n = -m_n; m_w = -m_w;
        m_front?.Invert(); m_back?.Invert();
        var t = m_front; m_front = m_back; m_back = t;
      }

      List<Poly> ClipPolygons(List<Poly> polys)
      {
        if (!m_has_plane) return new List<Poly>(polys);
        var front = new List<Poly>(); var back = new List<Poly>();
        foreach (var p in polys) Split(m_n, m_w, p, front, back, front, back);
        if (m_front != null) front = m_front.ClipPolygons(front);
        back = m_back != null ? m_back.ClipPolygons(back) : new List<Poly>();
        front.AddRange(back);
        return front;
      }

      public void ClipTo(Node bsp)
      {
        m_polys = bsp.ClipPolygons(m_polys);
        m_front?.ClipTo(bsp); m_back?.ClipTo(bsp);
      }

      public List<Poly> AllPolygons()
      {
        var list = new List<Poly>(m_polys);
        if (m_front != null) list.AddRange(m_front.AllPolygons());
        if (m_back != null) list.AddRange(m_back.AllPolygons());
        return list;
      }

      public void Build(List<Poly> polys)
      {
        if (polys.Count == 0) return;
        if (!m_has_plane) { m_n = polys[0].N; m_w = polys[0].W; m_has_plane = true; }
        var front = new List<Poly>(); var back = new List<Poly>();
        foreach (var p in polys) Split(m_n, m_w, p, m_polys, m_polys, front, back);
        if (front.Count > 0) { if (m_front == null) m_front = new Node(new Poly[0]); m_front.Build(front); }
        if (back.Count > 0) { if (m_back == null) m_back = new Node(new Poly[0]); m_back.Build(back); }
      }
    }

    /// <summary>The faces of the brep as polygons of the source index, turned to face outward.</summary>
    internal static List<Poly> FromBrep(Brep brep, int source)
    {
      var polys = brep.m_faces.Select(f => new Poly(new List<Point3d>(f), source)).Where(p => p.IsValid).ToList();
      if (Volume(polys) < 0) foreach (var p in polys) p.Flip();
      return polys;
    }

    static List<Poly> Copy(IEnumerable<Poly> polys) { return polys.Select(p => p.Clone()).ToList(); }

    internal static List<Poly> Union(IEnumerable<Poly> a, IEnumerable<Poly> b)
    {
      var na = new Node(Copy(a)); var nb = new Node(Copy(b));
      na.ClipTo(nb); nb.ClipTo(na); nb.Invert(); nb.ClipTo(na); nb.Invert();
      na.Build(nb.AllPolygons());
      return na.AllPolygons();
    }

    internal static List<Poly> Difference(IEnumerable<Poly> a, IEnumerable<Poly> b)
    {
      var na = new Node(Copy(a)); var nb = new Node(Copy(b));
      na.Invert(); na.ClipTo(nb); nb.ClipTo(na); nb.Invert(); nb.ClipTo(na); nb.Invert();
      na.Build(nb.AllPolygons()); na.Invert();
      return na.AllPolygons();
    }

    internal static List<Poly> Intersection(IEnumerable<Poly> a, IEnumerable<Poly> b)
    {
      var na = new Node(Copy(a)); var nb = new Node(Copy(b));
      na.Invert(); nb.ClipTo(na); nb.Invert(); na.ClipTo(nb); nb.ClipTo(na);
      na.Build(nb.AllPolygons()); na.Invert();
      return na.AllPolygons();
    }

    /// <summary>Enclosed volume by the divergence theorem (positive for outward faces).</summary>
    internal static double Volume(IEnumerable<Poly> polys)
    {
      double v = 0;
      foreach (var p in polys)
        for (int i = 1; i + 1 < p.V.Count; i++)
          v += (Vector3d)p.V[0] * Vector3d.CrossProduct((Vector3d)p.V[i], (Vector3d)p.V[i + 1]);
      return v / 6.0;
    }

    static bool OnSegment(Point3d p, Point3d a, Point3d b, double tol)
    {
      var ab = b - a; double len2 = ab * ab;
      if (len2 <= 0) return p.DistanceTo(a) <= tol;
      double t = ((p - a) * ab) / len2;
      if (t < -1e-9 || t > 1 + 1e-9) return false;
      return p.DistanceTo(a + ab * t) <= tol;
    }

    /// <summary>The polygons in groups that touch each other (a shared corner, or a corner on another's edge).</summary>
    internal static List<List<Poly>> Shells(List<Poly> polys, double tol)
    {
      int n = polys.Count;
      var parent = Enumerable.Range(0, n).ToArray();
      Func<int, int> find = null;
      find = i => parent[i] == i ? i : (parent[i] = find(parent[i]));
      var boxes = polys.Select(p => new BoundingBox(p.V)).ToArray();
      for (int i = 0; i < n; i++)
        for (int j = i + 1; j < n; j++)
        {
          if (find(i) == find(j)) continue;
          var bi = boxes[i]; bi.Inflate(tol);
          if (!BoxesMeet(bi, boxes[j])) continue;
          if (Touch(polys[i], polys[j], tol) || Touch(polys[j], polys[i], tol)) parent[find(i)] = find(j);
        }
      return Enumerable.Range(0, n).GroupBy(find).Select(g => g.Select(i => polys[i]).ToList()).ToList();
    }
    static bool BoxesMeet(BoundingBox a, BoundingBox b)
    {
      return a.Min.X <= b.Max.X && b.Min.X <= a.Max.X && a.Min.Y <= b.Max.Y && b.Min.Y <= a.Max.Y && a.Min.Z <= b.Max.Z && b.Min.Z <= a.Max.Z;
    }
    static bool Touch(Poly a, Poly b, double tol)
    {
      foreach (var p in a.V)
        for (int k = 0; k < b.V.Count; k++)
          if (OnSegment(p, b.V[k], b.V[(k + 1) % b.V.Count], tol)) return true;
      return false;
    }

    internal static Brep ToBrep(IEnumerable<Poly> polys) { return new Brep(polys.Select(p => p.V)); }
  }
}
