// Stand-in for a face of the host's boundary representation: a planar polygon, as a surface over the
// rectangle of its plane that holds the polygon; a face that keeps a curved surface is that surface.
using System;
using System.Collections.Generic;
using System.Linq;

namespace Rhino.Geometry
{
  [Serializable]
  public class BrepFace : Surface
  {
    readonly Brep m_brep;
    readonly int m_index;

    internal BrepFace(Brep brep, int index) { m_brep = brep; m_index = index; }

    List<Point3d> Loop => m_brep.m_faces[m_index];
    Plane FacePlane
    {
      get
      {
        var loop = Loop;
        var n = Brep.PolygonNormal(loop);
        var x = loop[1] - loop[0];
        var p = new Plane(loop[0], x, Vector3d.CrossProduct(n, x));
        return p;
      }
    }
    public Brep Brep => m_brep;
    public int FaceIndex => m_index;
    /// <summary>Each face has its own surface (Brep.Surfaces), at the face's index.</summary>
    public int SurfaceIndex => m_index;
    // The meshes set on the faces of each brep, by face and kind.
    static readonly System.Runtime.CompilerServices.ConditionalWeakTable<Brep, System.Collections.Generic.Dictionary<(int, MeshType), Mesh>> s_meshes =
      new System.Runtime.CompilerServices.ConditionalWeakTable<Brep, System.Collections.Generic.Dictionary<(int, MeshType), Mesh>>();
    /// <summary>The face's mesh of the kind, once one is set; null before.</summary>
    public Mesh GetMesh(MeshType meshType)
    {
      return s_meshes.TryGetValue(m_brep, out var d) && d.TryGetValue((m_index, meshType), out var m) ? m : null;
    }
    public bool SetMesh(MeshType meshType, Mesh mesh)
    {
      var d = s_meshes.GetOrCreateValue(m_brep);
      if (mesh == null) d.Remove((m_index, meshType)); else d[(m_index, meshType)] = mesh;
      return true;
    }
    /// <summary>True when the face's normal is turned against its corners' order as given; setting it turns the face over.</summary>
    public bool OrientationIsReversed
    {
      get => m_brep.m_reversed_faces.Contains(m_index);
      set
      {
        if (value == OrientationIsReversed) return;
        m_brep.m_faces[m_index].Reverse();
        if (value) m_brep.m_reversed_faces.Add(m_index); else m_brep.m_reversed_faces.Remove(m_index);
      }
    }
    public override DocObjects.ObjectType ObjectType => DocObjects.ObjectType.Surface;
    /// <summary>The part of the face inside the (u, v) rectangle, as the face of a new brep; null when nothing is left.</summary>
    public Surface Trim(Interval u, Interval v)
    {
      var plane = FacePlane;
      var poly = Loop.Select(q => { plane.ClosestParameter(q, out double s, out double t); return new Point2d(s, t); }).ToList();
      // clip against the four sides of the rectangle in turn
      poly = Clip(poly, p => p.X - u.Min);
      poly = Clip(poly, p => u.Max - p.X);
      poly = Clip(poly, p => p.Y - v.Min);
      poly = Clip(poly, p => v.Max - p.Y);
      if (poly.Count < 3) return null;
      return new Brep(new[] { poly.Select(p => plane.PointAt(p.X, p.Y)) }).Faces[0];
    }
    static List<Point2d> Clip(List<Point2d> poly, Func<Point2d, double> inside)
    {
      var result = new List<Point2d>();
      for (int i = 0; i < poly.Count; i++)
      {
        Point2d a = poly[i], b = poly[(i + 1) % poly.Count];
        double da = inside(a), db = inside(b);
        if (da >= 0) result.Add(a);
        if ((da >= 0) != (db >= 0))
        {
          double t = da / (da - db);
          result.Add(new Point2d(a.X + t * (b.X - a.X), a.Y + t * (b.Y - a.Y)));
        }
      }
      return result;
    }

    /// <summary>The curved surface the face keeps (a revolved or NURBS surface's brep); null for a flat face, which is its polygon.
    /// A kept surface is tested for flatness once, not at every evaluation.</summary>
    internal Surface CurvedSurface
    {
      get
      {
        if (!m_brep.m_face_surfaces.TryGetValue(m_index, out var s)) return null;
        if (!ReferenceEquals(s, m_tested)) { m_tested = s; m_curved = !s.IsPlanar(); }
        return m_curved ? s : null;
      }
    }
    Surface m_tested;
    bool m_curved;
    public override Interval Domain(int direction)
    {
      if (CurvedSurface is Surface curved) return curved.Domain(direction);
      var p = FacePlane;
      var values = Loop.Select(q => { p.ClosestParameter(q, out double s, out double t); return direction == 0 ? s : t; }).ToList();
      return new Interval(values.Min(), values.Max());
    }
    internal override Point3d Evaluate(double u, double v) { return CurvedSurface?.PointAt(u, v) ?? FacePlane.PointAt(u, v); }
    /// <summary>The parameters of the closest point: the point's own in the face's plane, held to the domain (on a curved face, the surface's).</summary>
    public new bool ClosestPoint(Point3d testPoint, out double u, out double v)
    {
      if (CurvedSurface is Surface curved) return curved.ClosestPoint(testPoint, out u, out v);
      FacePlane.ClosestParameter(testPoint, out u, out v);
      Interval du = Domain(0), dv = Domain(1);
      u = Math.Max(du.Min, Math.Min(du.Max, u)); v = Math.Max(dv.Min, Math.Min(dv.Max, v));
      return true;
    }
    public override Vector3d NormalAt(double u, double v) { if (CurvedSurface is Surface curved) return curved.NormalAt(u, v); var n = Brep.PolygonNormal(Loop); n.Unitize(); return n; }
    public override bool TryGetPlane(out Plane plane, double tolerance) { var p = FacePlane; plane = p; return p.IsValid && Loop.All(q => Math.Abs(p.DistanceTo(q)) <= Math.Max(tolerance, RhinoMath.SqrtEpsilon)); }
    internal override IEnumerable<Point3d> DefiningPoints() { return Loop; }
    internal override void ApplyTransform(Transform xform) { m_brep.Transform(xform); }
    /// <summary>Inside, outside or on the boundary of the face's polygon at (u, v).</summary>
    /// <summary>The iso curve of the face's surface: a face here is bounded by its outer loop only, so it is one piece.</summary>
    public Curve[] TrimAwareIsoCurve(int direction, double constantParameter)
    {
      var c = IsoCurve(direction, constantParameter);
      return c == null ? new Curve[0] : new[] { c };
    }
    public PointFaceRelation IsPointOnFace(double u, double v)
    {
      var p = FacePlane;
      var poly = Loop.Select(q => { p.ClosestParameter(q, out double s, out double t); return new Point2d(s, t); }).ToList();
      double tol = RhinoMath.SqrtEpsilon;
      for (int i = 0; i < poly.Count; i++)
      {
        var a = poly[i]; var b = poly[(i + 1) % poly.Count];
        var l = new Line(new Point3d(a.X, a.Y, 0), new Point3d(b.X, b.Y, 0));
        if (l.DistanceTo(new Point3d(u, v, 0), true) <= tol) return PointFaceRelation.Boundary;
      }
      bool inside = false;
      for (int i = 0, j = poly.Count - 1; i < poly.Count; j = i++)
        if ((poly[i].Y > v) != (poly[j].Y > v) && u < (poly[j].X - poly[i].X) * (v - poly[i].Y) / (poly[j].Y - poly[i].Y) + poly[i].X) inside = !inside;
      return inside ? PointFaceRelation.Interior : PointFaceRelation.Exterior;
    }
    /// <summary>The face's surface already spans just its polygon.</summary>
    public bool ShrinkSurfaceToEdge() { return true; }
    public bool IsSurface => true;
    /// <summary>The surface set with ChangeSurface, else the plane surface over the rectangle that holds the face.</summary>
    public Surface UnderlyingSurface()
    {
      if (m_brep.m_face_surfaces.TryGetValue(m_index, out var surface)) return surface;
      var p = FacePlane; return new PlaneSurface(p, Domain(0), Domain(1));
    }
    public override NurbsSurface ToNurbsSurface() { return UnderlyingSurface().ToNurbsSurface(); }
    /// <summary>Makes the brep's surface at the index (Brep.AddSurface) the face's surface.</summary>
    public bool ChangeSurface(int surfaceIndex)
    {
      if (surfaceIndex < 0 || surfaceIndex >= m_brep.m_surfaces.Count) return false;
      m_brep.m_face_surfaces[m_index] = m_brep.m_surfaces[surfaceIndex];
      return true;
    }
    /// <summary>
    /// The edges are the sides of the face's polygon: each corner moves onto the face's surface (set with
    /// ChangeSurface) at its parameters in the face's plane, in every face that holds it; a corner that another
    /// face holds too moves only when shared edges are rebuilt, and none moves unless vertices are rebuilt.
    /// </summary>
    public bool RebuildEdges(double tolerance, bool rebuildSharedEdges, bool rebuildVertices)
    {
      if (!m_brep.m_face_surfaces.TryGetValue(m_index, out var surface)) return true;
      if (!rebuildVertices) return true;
      var p = FacePlane;
      var loop = Loop;
      var moved = loop.Select(q => { p.ClosestParameter(q, out double s, out double t); return surface.PointAt(s, t); }).ToList();
      for (int i = 0; i < moved.Count; i++)
      {
        var corner = loop[i];
        if (corner.DistanceTo(moved[i]) <= tolerance) continue;
        bool shared = m_brep.m_faces.Where((f, k) => k != m_index).Any(f => f.Any(q => q.EpsilonEquals(corner, 1e-9)));
        if (shared && !rebuildSharedEdges) continue;
        foreach (var f in m_brep.m_faces)
          for (int j = 0; j < f.Count; j++)
            if (f[j].EpsilonEquals(corner, 1e-9)) f[j] = moved[i];
      }
      return true;
    }
    /// <summary>
    /// A brep of the face's surface refit so the edge (a trimmed edge running across the surface) becomes
    /// its side, with the degree and the added knots (0 to 1 along the edge); cut into Bezier faces when
    /// asked. Null with the reason when the edge cannot be refit.
    /// </summary>
    public Brep RefitTrim(BrepEdge edge, IEnumerable<double> knots, int degree, bool bSplitIntoBeziers, double tolerance, ref Line deviation, ref RefitTrimFailure failure)
    {
      deviation = Line.Unset;
      if (edge == null || Array.IndexOf(AdjacentEdges(), edge.EdgeIndex) < 0) { failure = RefitTrimFailure.EdgeDoesNotSpanSurface; return null; }
      var refit = RefitTools.RefitTrim(this, edge, knots, degree, tolerance, ref deviation, ref failure, out int direction);
      if (refit == null) return null;
      var brep = new Brep();
      foreach (var piece in bSplitIntoBeziers ? RefitTools.BezierPieces(refit, direction) : new List<NurbsSurface> { refit })
        brep.Append(piece.ToBrep());
      return brep;
    }
    /// <summary>
    /// The face cut by the curves (each taken as the straight line between its ends, in the face's plane)
    /// where a line crosses it from side to side; null when no curve cuts it.
    /// </summary>
    public Brep Split(IEnumerable<Curve> curves, double tolerance)
    {
      var plane = FacePlane;
      var pieces = new List<List<Point3d>> { Loop.ToList() };
      bool cut = false;
      foreach (var curve in curves ?? new Curve[0])
      {
        if (curve == null) continue;
        Point3d a = plane.ClosestPoint(curve.PointAtStart), b = plane.ClosestPoint(curve.PointAtEnd);
        double length = a.DistanceTo(b);
        if (length <= tolerance) continue;
        var along = (b - a) / length;
        var normal = Vector3d.CrossProduct(plane.ZAxis, along);
        var next = new List<List<Point3d>>();
        foreach (var poly in pieces)
        {
          var left = ClipPolygon(poly, p => (p - a) * normal);
          var right = ClipPolygon(poly, p => -((p - a) * normal));
          // the chord of the polygon on the line must lie within the curve's ends
          var chord = left.Where(p => Math.Abs((p - a) * normal) <= tolerance).Select(p => (p - a) * along).ToList();
          bool crosses = chord.Count >= 2 && chord.Min() >= -tolerance && chord.Max() <= length + tolerance;
          if (crosses && left.Count >= 3 && right.Count >= 3 && Brep.PolygonNormal(left).Length > tolerance * tolerance && Brep.PolygonNormal(right).Length > tolerance * tolerance)
          {
            next.Add(left); next.Add(right); cut = true;
          }
          else next.Add(poly);
        }
        pieces = next;
      }
      return cut ? new Brep(pieces) : null;
    }
    static List<Point3d> ClipPolygon(List<Point3d> poly, Func<Point3d, double> inside)
    {
      var result = new List<Point3d>();
      for (int i = 0; i < poly.Count; i++)
      {
        Point3d a = poly[i], b = poly[(i + 1) % poly.Count];
        double da = inside(a), db = inside(b);
        if (da >= 0) result.Add(a);
        if ((da > 0 && db < 0) || (da < 0 && db > 0)) result.Add(a + (b - a) * (da / (da - db)));
      }
      return result;
    }
    /// <summary>The face moved the distance along its normal (a planar face offsets exactly), as the face of a new brep.</summary>
    public Surface Offset(double offsetDistance, double tolerance)
    {
      var n = Brep.PolygonNormal(Loop);
      if (!n.Unitize()) return null;
      return new Brep(new[] { Loop.Select(q => q + n * offsetDistance) }).Faces[0];
    }
    /// <summary>A one-face brep of the face's polygon that keeps the face's surface.</summary>
    public Brep DuplicateFace(bool duplicateMeshes)
    {
      var brep = new Brep(new[] { (IEnumerable<Point3d>)Loop.ToList() });
      if (m_brep.m_face_surfaces.TryGetValue(m_index, out var surface)) brep.m_face_surfaces[0] = (Surface)surface.Duplicate();
      return brep;
    }
    public override Brep ToBrep() { return DuplicateFace(false); }
    public BrepLoop OuterLoop => new BrepLoop(this, m_brep.OuterOf(m_index) ?? Loop, BrepLoopType.Outer);
    /// <summary>The outer loop, then the loops of the face's holes.</summary>
    public Collections.BrepLoopList Loops => new Collections.BrepLoopList(new[] { OuterLoop }.Concat(m_brep.HolesOf(m_index).Select(h => new BrepLoop(this, h, BrepLoopType.Inner))));
    public System.Drawing.Color PerFaceColor
    {
      get { return m_brep.m_face_colors.TryGetValue(m_index, out var c) ? c : System.Drawing.Color.Empty; }
      set { if (value.IsEmpty) m_brep.m_face_colors.Remove(m_index); else m_brep.m_face_colors[m_index] = value; }
    }
    /// <summary>The material channel the face renders with: an index of the object material's channels, 0 for the
    /// object's own material.</summary>
    public int MaterialChannelIndex
    {
      get { return m_brep.m_face_material_channels.TryGetValue(m_index, out var c) ? c : 0; }
      set { if (value == 0) m_brep.m_face_material_channels.Remove(m_index); else m_brep.m_face_material_channels[m_index] = value; }
    }
    public void ClearMaterialChannelIndex() { MaterialChannelIndex = 0; }
    /// <summary>Indices of the brep's edges that bound this face.</summary>
    public int[] AdjacentEdges()
    {
      var edges = m_brep.Edges;
      var result = new List<int>();
      for (int i = 0; i < edges.Count; i++) if (Array.IndexOf(edges[i].AdjacentFaces(), m_index) >= 0) result.Add(i);
      return result.ToArray();
    }
    public Curve OuterLoopCurve => new PolylineCurve(Loop.Concat(new[] { Loop[0] }));
  }
}
