// Stand-in for the host's boundary representation: it holds planar polygon faces (outer loops) and
// answers areas, volumes, edges and bounding boxes from them; trimmed free-form solids are not modelled.
using System;
using System.Collections.Generic;
using System.Linq;

namespace Rhino.Geometry
{
  [Serializable]
  public partial class Brep : GeometryBase
  {
    internal List<List<Point3d>> m_faces = new List<List<Point3d>>();

    public Brep() { }
    internal Brep(IEnumerable<IEnumerable<Point3d>> faces) { foreach (var f in faces) m_faces.Add(f.ToList()); }

    public override DocObjects.ObjectType ObjectType => DocObjects.ObjectType.Brep;
    public override bool IsValid => base.IsValid && m_faces.Count > 0 && m_faces.All(f => f.Count >= 3);
    public override bool HasBrepForm => true;

    internal IEnumerable<Line> EdgeLines()
    {
      var seen = new List<Line>();
      foreach (var f in m_faces)
        for (int i = 0; i < f.Count; i++)
        {
          var l = new Line(f[i], f[(i + 1) % f.Count]);
          if (!seen.Any(s => (s.From.EpsilonEquals(l.From, 1e-9) && s.To.EpsilonEquals(l.To, 1e-9)) || (s.From.EpsilonEquals(l.To, 1e-9) && s.To.EpsilonEquals(l.From, 1e-9))))
            seen.Add(l);
        }
      return seen;
    }
    int EdgeUseCount(Line l)
    {
      int n = 0;
      foreach (var f in m_faces)
        for (int i = 0; i < f.Count; i++)
        {
          var a = f[i]; var b = f[(i + 1) % f.Count];
          if ((a.EpsilonEquals(l.From, 1e-9) && b.EpsilonEquals(l.To, 1e-9)) || (a.EpsilonEquals(l.To, 1e-9) && b.EpsilonEquals(l.From, 1e-9))) n++;
        }
      return n;
    }

    /// <summary>Closed when every edge is shared by two faces.</summary>
    /// <summary>Inside when a ray from the point crosses the faces an odd number of times (solids only).</summary>
    public bool IsPointInside(Point3d point, double tolerance, bool strictlyIn)
    {
      if (!IsSolid) return false;
      var box = GetBoundingBox(false);
      var ray = new LineCurve(point, point + new Vector3d(0.5773, 0.5829, 0.5715) * (box.Diagonal.Length * 2 + 1));
      if (!Intersect.Intersection.CurveBrep(ray, this, tolerance, 0, out double[] t)) return false;
      if (t.Any(x => ray.PointAt(x).DistanceTo(point) <= tolerance)) return !strictlyIn;
      return t.Length % 2 == 1;
    }
    /// <summary>Variable-radius edge fillets are not modelled: null (constant-radius ones: Brep.FilletEdges.cs).</summary>
    public static Brep[] CreateFilletEdgesVariableRadius(Brep brep, IEnumerable<int> edgeIndices, IDictionary<int, IList<BrepEdgeFilletDistance>> edgeDistances, BlendType blendType, RailType railType, bool setbackFillets, double tolerance, double angleTolerance) { return null; }
    public bool IsSolid => m_faces.Count > 0 && EdgeLines().All(e => EdgeUseCount(e) == 2);
    public bool IsManifold => EdgeLines().All(e => EdgeUseCount(e) <= 2);
    /// <summary>Whether the brep is manifold and its faces can be oriented alike: no edge is run the same way by two faces.</summary>
    public bool IsOrientedManifold(out bool isManifold, out bool isOrientable)
    {
      isManifold = IsManifold;
      var directed = new List<Line>();
      isOrientable = true;
      foreach (var f in m_faces)
        for (int i = 0; i < f.Count && isOrientable; i++)
        {
          var l = new Line(f[i], f[(i + 1) % f.Count]);
          if (directed.Any(d => d.From.EpsilonEquals(l.From, 1e-9) && d.To.EpsilonEquals(l.To, 1e-9))) isOrientable = false;
          directed.Add(l);
        }
      return isManifold && isOrientable;
    }
    public bool IsSurface => m_faces.Count == 1;
    public int FaceCount => m_faces.Count;
    /// <summary>The closest point on the faces (a planar polygon each, or the curved surface a face keeps).</summary>
    public Point3d ClosestPoint(Point3d testPoint)
    {
      return ClosestPoint(testPoint, out Point3d p, out _, out _, out _, 0, out _) ? p : Point3d.Unset;
    }
    public bool ClosestPoint(Point3d testPoint, out Point3d closestPoint, out ComponentIndex ci, out double s, out double t, double maximumDistance, out Vector3d normal)
    {
      closestPoint = Point3d.Unset; ci = new ComponentIndex(ComponentIndexType.InvalidType, -1); s = t = 0; normal = Vector3d.Zero;
      double best = double.MaxValue;
      for (int i = 0; i < m_faces.Count; i++)
      {
        var f = m_faces[i];
        // A face that keeps a curved surface is that surface.
        if (Faces[i].CurvedSurface is Surface surface)
        {
          surface.ClosestPoint(testPoint, out double u, out double v);
          var p = surface.PointAt(u, v);
          if (p.DistanceTo(testPoint) < best) { best = p.DistanceTo(testPoint); closestPoint = p; ci = new ComponentIndex(ComponentIndexType.BrepFace, i); normal = surface.NormalAt(u, v); s = u; t = v; }
          continue;
        }
        var n = PolygonNormal(f); if (!n.Unitize()) continue;
        var plane = new Plane(f[0], n);
        var proj = plane.ClosestPoint(testPoint);
        Point3d q;
        if (PointInPolygon(f, proj, plane)) q = proj;
        else
        {
          q = f[0]; double dq = double.MaxValue;
          for (int k = 0; k < f.Count; k++) { var e = new Line(f[k], f[(k + 1) % f.Count]); var c = e.ClosestPoint(testPoint, true); double dc = c.DistanceTo(testPoint); if (dc < dq) { dq = dc; q = c; } }
        }
        double d = q.DistanceTo(testPoint);
        if (d < best)
        {
          best = d; closestPoint = q; ci = new ComponentIndex(ComponentIndexType.BrepFace, i); normal = n;
          var face = new BrepFace(this, i); face.ClosestPoint(q, out s, out t);
        }
      }
      return closestPoint.IsValid && (maximumDistance <= 0 || best <= maximumDistance);
    }
    static bool PointInPolygon(IList<Point3d> f, Point3d p, Plane plane)
    {
      plane.ClosestParameter(p, out double px, out double py);
      var pts = f.Select(q => { plane.ClosestParameter(q, out double x, out double y); return (x, y); }).ToList();
      bool inside = false;
      for (int i = 0, j = pts.Count - 1; i < pts.Count; j = i++)
        if ((pts[i].y > py) != (pts[j].y > py) && px < (pts[j].x - pts[i].x) * (py - pts[i].y) / (pts[j].y - pts[i].y) + pts[i].x) inside = !inside;
      return inside;
    }
    public Collections.BrepFaceList Faces => new Collections.BrepFaceList(this);
    /// <summary>Surfaces added to the brep, and the faces given one of them as their surface.</summary>
    internal List<Surface> m_surfaces = new List<Surface>();
    internal Dictionary<int, Surface> m_face_surfaces = new Dictionary<int, Surface>();
    /// <summary>The faces turned over (BrepFace.OrientationIsReversed).</summary>
    internal HashSet<int> m_reversed_faces = new HashSet<int>();
    /// <summary>Adds a surface a face can take (BrepFace.ChangeSurface); its index.</summary>
    public int AddSurface(Surface surface) { if (surface == null) return -1; m_surfaces.Add(surface); return m_surfaces.Count - 1; }
    /// <summary>Drops the added surfaces no face uses.</summary>
    public bool Compact() { m_surfaces.RemoveAll(x => !m_face_surfaces.ContainsValue(x)); return true; }
    /// <summary>Moves the corners of different faces lying within the tolerance together; the number of edges that became shared.</summary>
    public int JoinNakedEdges(double tolerance)
    {
      int before = EdgeLines().Count(e => EdgeUseCount(e) == 2);
      for (int f = 0; f < m_faces.Count; f++)
        for (int i = 0; i < m_faces[f].Count; i++)
          for (int g = 0; g < f; g++)
            foreach (var q in m_faces[g])
              if (q.DistanceTo(m_faces[f][i]) <= tolerance) { m_faces[f][i] = q; break; }
      return EdgeLines().Count(e => EdgeUseCount(e) == 2) - before;
    }
    internal Dictionary<int, System.Drawing.Color> m_face_colors = new Dictionary<int, System.Drawing.Color>();
    /// <summary>The material channel of each face that has one.</summary>
    internal Dictionary<int, int> m_face_material_channels = new Dictionary<int, int>();
    /// <summary>Outward when the divergence volume is positive, inward when negative, none for open breps.</summary>
    public BrepSolidOrientation SolidOrientation
    {
      get
      {
        if (!IsSolid) return BrepSolidOrientation.None;
        double v = GetVolume();
        return v > 0 ? BrepSolidOrientation.Outward : v < 0 ? BrepSolidOrientation.Inward : BrepSolidOrientation.Unknown;
      }
    }
    /// <summary>One planar face per closed planar curve (a polyline's corners, else points along the curve); open curves give no face.</summary>
    public static Brep[] CreatePlanarBreps(IEnumerable<Curve> inputLoops, double tolerance)
    {
      var result = new List<Brep>();
      if (inputLoops == null) return null;
      foreach (var c in inputLoops)
      {
        if (c == null || !c.IsClosed || !c.TryGetPlane(out _, Math.Max(tolerance, RhinoMath.ZeroTolerance))) continue;
        var pts = Polygon(c, tolerance);
        if (pts.Count >= 3) result.Add(new Brep(new[] { pts }));
      }
      return result.Count == 0 ? null : result.ToArray();
    }
    public static Brep[] CreatePlanarBreps(Curve inputLoop, double tolerance) { return CreatePlanarBreps(new[] { inputLoop }, tolerance); }
    /// <summary>At the active document's absolute tolerance.</summary>
    public static Brep[] CreatePlanarBreps(IEnumerable<Curve> inputLoops) { return CreatePlanarBreps(inputLoops, RhinoDoc.ActiveDoc?.ModelAbsoluteTolerance ?? 0.001); }
    /// <summary>The edges: the wireframe of planar faces has no interior iso curves.</summary>
    public Curve[] GetWireframe(int density) { return EdgeLines().Select(l => (Curve)new LineCurve(l)).ToArray(); }
    /// <summary>
    /// A copy with a face on every closed loop of naked edges that is planar within the tolerance;
    /// null when there is no planar hole.
    /// </summary>
    public Brep CapPlanarHoles(double tolerance)
    {
      // the naked edges, in the direction their face runs them
      var naked = new List<(Point3d a, Point3d b)>();
      foreach (var f in m_faces)
        for (int i = 0; i < f.Count; i++)
        {
          var l = new Line(f[i], f[(i + 1) % f.Count]);
          if (EdgeUseCount(l) == 1) naked.Add((l.From, l.To));
        }
      var caps = new List<List<Point3d>>();
      while (naked.Count > 0)
      {
        var loop = new List<Point3d> { naked[0].a };
        var end = naked[0].b;
        naked.RemoveAt(0);
        while (!end.EpsilonEquals(loop[0], 1e-9))
        {
          int next = naked.FindIndex(e => e.a.EpsilonEquals(end, 1e-9));
          if (next < 0) { loop = null; break; }
          loop.Add(end);
          end = naked[next].b;
          naked.RemoveAt(next);
        }
        if (loop == null || loop.Count < 3) continue;
        var n = PolygonNormal(loop);
        if (!n.Unitize()) continue;
        var plane = new Plane(loop[0], n);
        if (loop.Any(p => Math.Abs(plane.DistanceTo(p)) > Math.Max(tolerance, RhinoMath.SqrtEpsilon))) continue;
        // the cap runs the loop backwards, so it faces the same way as its neighbours
        loop.Reverse();
        caps.Add(loop);
      }
      if (caps.Count == 0) return null;
      var capped = DuplicateBrep();
      capped.m_faces.AddRange(caps);
      return capped;
    }
    public Collections.BrepEdgeList Edges => new Collections.BrepEdgeList(this);
    public Collections.BrepTrimList Trims => new Collections.BrepTrimList(this);
    public Collections.BrepVertexList Vertices => new Collections.BrepVertexList(this);
    /// <summary>One outer loop per face (faces have no holes here).</summary>
    public Collections.BrepLoopList Loops => new Collections.BrepLoopList(Faces.SelectMany(f => f.Loops));
    public IList<Curve> Curves3D => EdgeLines().Select(l => (Curve)new LineCurve(l)).ToList();
    public IList<Surface> Surfaces => Faces.Select(f => f.UnderlyingSurface()).ToList();
    /// <summary>Valid when every face has at least three corners and no edge is shared by more than two faces.</summary>
    public bool IsValidTopology(out string log)
    {
      if (m_faces.Count == 0) { log = "no faces"; return false; }
      if (m_faces.Any(f => f.Count < 3)) { log = "a face has fewer than three corners"; return false; }
      if (!IsManifold) { log = "an edge is shared by more than two faces"; return false; }
      log = string.Empty;
      return true;
    }
    /// <summary>A brep from a surface that has a polygon form (plane surfaces, faces, polyline extrusions); null otherwise.</summary>
    public static Brep CreateFromSurface(Surface surface) { return surface?.ToBrep(); }
    /// <summary>The brep form of a brep, surface or extrusion; null for other geometry.</summary>
    public static Brep TryConvertBrep(GeometryBase geometry) { return geometry is Brep b ? b : geometry is Surface s ? s.ToBrep() : null; }

    public Curve[] DuplicateEdgeCurves() { return EdgeLines().Select(l => (Curve)new LineCurve(l)).ToArray(); }
    public Curve[] DuplicateEdgeCurves(bool nakedOnly)
    {
      return EdgeLines().Where(l => !nakedOnly || EdgeUseCount(l) == 1).Select(l => (Curve)new LineCurve(l)).ToArray();
    }
    public Curve[] DuplicateNakedEdgeCurves(bool outer, bool inner) { return DuplicateEdgeCurves(true); }
    public Point3d[] DuplicateVertices()
    {
      var pts = new List<Point3d>();
      foreach (var f in m_faces) foreach (var p in f) if (!pts.Any(q => q.EpsilonEquals(p, 1e-9))) pts.Add(p);
      return pts.ToArray();
    }

    internal static Vector3d PolygonNormal(IList<Point3d> f)
    {
      var n = new Vector3d();
      for (int i = 0; i < f.Count; i++)
      {
        var a = f[i]; var b = f[(i + 1) % f.Count];
        n += new Vector3d((a.Y - b.Y) * (a.Z + b.Z), (a.Z - b.Z) * (a.X + b.X), (a.X - b.X) * (a.Y + b.Y));
      }
      return n * 0.5;
    }
    public double GetArea() { return m_faces.Sum(f => PolygonNormal(f).Length); }
    public double GetArea(double relativeTolerance, double absoluteTolerance) { return GetArea(); }
    /// <summary>Divergence theorem over the faces; meaningful for solids.</summary>
    public double GetVolume()
    {
      double v = 0;
      foreach (var f in m_faces)
        for (int i = 1; i + 1 < f.Count; i++)
          v += (new Vector3d(f[0]) * Vector3d.CrossProduct(new Vector3d(f[i]), new Vector3d(f[i + 1]))) / 6.0;
      return Math.Abs(v);
    }
    public double GetVolume(double relativeTolerance, double absoluteTolerance) { return GetVolume(); }

    /// <summary>The faces' corners, and the points of the curved surfaces faces keep (a sphere's face runs round its seam only).</summary>
    internal override IEnumerable<Point3d> DefiningPoints() { return m_faces.SelectMany(f => f).Concat(m_face_surfaces.Values.Where(x => !x.IsPlanar()).SelectMany(x => x.DefiningPoints())); }
    internal override void ApplyTransform(Transform xform)
    {
      foreach (var f in m_faces) for (int i = 0; i < f.Count; i++) f[i] = xform * f[i];
      foreach (var surface in m_surfaces.Concat(m_face_surfaces.Values).Distinct()) surface.Transform(xform);
    }
    /// <summary>A copy with copies of the faces' surfaces, orientation, colours, material channels and holes.</summary>
    internal override GeometryBase DuplicateShallowCopy()
    {
      var copies = m_surfaces.Concat(m_face_surfaces.Values).Distinct().ToDictionary(x => x, x => (Surface)x.Duplicate());
      return new Brep(m_faces)
      {
        m_surfaces = m_surfaces.Select(x => copies[x]).ToList(), m_face_surfaces = m_face_surfaces.ToDictionary(f => f.Key, f => copies[f.Value]), m_reversed_faces = new HashSet<int>(m_reversed_faces),
        m_face_colors = new Dictionary<int, System.Drawing.Color>(m_face_colors), m_face_material_channels = new Dictionary<int, int>(m_face_material_channels),
        m_face_holes = m_face_holes == null ? null : new Dictionary<int, (List<Point3d> Outer, List<List<Point3d>> Holes)>(m_face_holes)
      };
    }
    public Brep DuplicateBrep() { return (Brep)Duplicate(); }
    public void Flip() { foreach (var f in m_faces) f.Reverse(); }
    public void Append(Brep other) { if (other != null) foreach (var f in other.m_faces) m_faces.Add(f.ToList()); }

    public static Brep CreateFromBox(Box box)
    {
      if (!box.IsValid) return null;
      return CreateFromBox(box.GetCorners());
    }
    public static Brep CreateFromBox(BoundingBox box) { return box.IsValid ? CreateFromBox(box.GetCorners()) : null; }
    public static Brep CreateFromBox(IEnumerable<Point3d> corners)
    {
      var c = corners.ToArray();
      if (c.Length != 8) return null;
      return new Brep(new[]
      {
        new[] { c[0], c[3], c[2], c[1] }, new[] { c[4], c[5], c[6], c[7] },
        new[] { c[0], c[1], c[5], c[4] }, new[] { c[1], c[2], c[6], c[5] },
        new[] { c[2], c[3], c[7], c[6] }, new[] { c[3], c[0], c[4], c[7] }
      });
    }
    public static Brep CreateFromCornerPoints(Point3d a, Point3d b, Point3d c, double tolerance) { return new Brep(new[] { new[] { a, b, c } }); }
    public static Brep CreateFromCornerPoints(Point3d a, Point3d b, Point3d c, Point3d d, double tolerance) { return new Brep(new[] { new[] { a, b, c, d } }); }
    public static Brep[] JoinBreps(IEnumerable<Brep> brepsToJoin, double tolerance)
    {
      var b = new Brep();
      foreach (var x in brepsToJoin) b.Append(x);
      return b.m_faces.Count == 0 ? null : new[] { b };
    }
  }
}
