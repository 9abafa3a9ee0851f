// Stand-in for the host's polygon mesh: vertices and faces in memory, with the measures,
// topology and edits computed from them.
using System;
using System.Collections.Generic;
using System.Linq;

namespace Rhino.Geometry
{
  [Serializable]
  public partial class Mesh : GeometryBase
  {
    internal List<Point3d> m_vertices = new List<Point3d>();
    internal List<MeshFace> m_faces = new List<MeshFace>();
    internal List<Vector3f> m_normals = new List<Vector3f>();
    internal List<Vector3f> m_face_normals = new List<Vector3f>();
    internal List<System.Drawing.Color> m_colors = new List<System.Drawing.Color>();
    internal List<Point2f> m_tcs = new List<Point2f>();

    public Mesh() { }
    public override DocObjects.ObjectType ObjectType => DocObjects.ObjectType.Mesh;
    public override bool IsValid => base.IsValid && m_vertices.Count > 0 && m_faces.Count > 0 && m_faces.All(f => f.IsValid(m_vertices.Count));

    public Collections.MeshVertexList Vertices => new Collections.MeshVertexList(this);
    public Collections.MeshFaceList Faces => new Collections.MeshFaceList(this);
    /// <summary>The signed volume the faces enclose (divergence theorem): negative when they face inward.</summary>
    public double Volume()
    {
      double v = 0;
      void Tri(int a, int b, int c) { Point3d p = m_vertices[a], q = m_vertices[b], r = m_vertices[c]; v += Vector3d.CrossProduct(new Vector3d(p), new Vector3d(q)) * new Vector3d(r) / 6.0; }
      foreach (var f in m_faces) { Tri(f.A, f.B, f.C); if (f.IsQuad) Tri(f.A, f.C, f.D); }
      return v;
    }
    /// <summary>The Gaussian curvature at each vertex by angle defect: (2 pi - the corner angles), or (pi - ...) on the
    /// boundary, over a third of the area of the triangles around it. Quads count as two triangles. Null without faces.</summary>
    public double[] DiscreteGaussianCurvatures()
    {
      if (m_faces.Count == 0) return null;
      int n = m_vertices.Count;
      var angle = new double[n]; var area = new double[n];
      var edges = new Dictionary<long, int>();
      void Edge(int a, int b) { long key = Math.Min(a, b) * (long)n + Math.Max(a, b); edges.TryGetValue(key, out var c); edges[key] = c + 1; }
      void Triangle(int a, int b, int c)
      {
        Point3d pa = m_vertices[a], pb = m_vertices[b], pc = m_vertices[c];
        double ar = Vector3d.CrossProduct(pb - pa, pc - pa).Length / 2;
        angle[a] += Vector3d.VectorAngle(pb - pa, pc - pa); angle[b] += Vector3d.VectorAngle(pa - pb, pc - pb); angle[c] += Vector3d.VectorAngle(pa - pc, pb - pc);
        area[a] += ar / 3; area[b] += ar / 3; area[c] += ar / 3;
      }
      foreach (var f in m_faces)
      {
        Triangle(f.A, f.B, f.C);
        if (f.IsQuad) { Triangle(f.A, f.C, f.D); Edge(f.A, f.B); Edge(f.B, f.C); Edge(f.C, f.D); Edge(f.D, f.A); }
        else { Edge(f.A, f.B); Edge(f.B, f.C); Edge(f.C, f.A); }
      }
      var boundary = new bool[n];
      foreach (var e in edges) if (e.Value == 1) { boundary[(int)(e.Key / n)] = true; boundary[(int)(e.Key % n)] = true; }
      var k = new double[n];
      for (int i = 0; i < n; i++) k[i] = area[i] > 0 ? ((boundary[i] ? Math.PI : 2 * Math.PI) - angle[i]) / area[i] : 0;
      return k;
    }
    public Collections.MeshVertexNormalList Normals => new Collections.MeshVertexNormalList(this);
    public Collections.MeshFaceNormalList FaceNormals => new Collections.MeshFaceNormalList(this);
    public Collections.MeshVertexColorList VertexColors => new Collections.MeshVertexColorList(this);
    public Collections.MeshTextureCoordinateList TextureCoordinates => new Collections.MeshTextureCoordinateList(this);
    public Collections.MeshTopologyEdgeList TopologyEdges => new Collections.MeshTopologyEdgeList(this);
    public Collections.MeshTopologyVertexList TopologyVertices => new Collections.MeshTopologyVertexList(this);

    /// <summary>Closed when every edge (by vertex position) is shared by exactly two faces.</summary>
    public bool IsClosed
    {
      get
      {
        var uses = EdgeUses();
        return uses.Count > 0 && uses.Values.All(v => v.Count == 2);
      }
    }
    /// <summary>Solid when closed: every edge joins two faces.</summary>
    public bool IsSolid => IsClosed;
    /// <summary>
    /// In this stub topologicalTest is ignored and isOriented is always true. Rhino checks that
    /// faces sharing an edge run along it in opposite directions.
    /// </summary>
    public bool IsManifold(bool topologicalTest, out bool isOriented, out bool hasBoundary)
    {
      var uses = EdgeUses();
      hasBoundary = uses.Values.Any(v => v.Count == 1);
      isOriented = true;
      return uses.Values.All(v => v.Count <= 2);
    }

    internal int TopologyIndex(int vertex)
    {
      var p = m_vertices[vertex];
      for (int i = 0; i < m_vertices.Count; i++) if (m_vertices[i] == p) return i;
      return vertex;
    }
    /// <summary>Edges keyed by the two topological vertex indices, with the faces that use them.</summary>
    internal Dictionary<(int, int), List<int>> EdgeUses()
    {
      var d = new Dictionary<(int, int), List<int>>();
      var topo = Enumerable.Range(0, m_vertices.Count).Select(TopologyIndex).ToArray();
      for (int fi = 0; fi < m_faces.Count; fi++)
      {
        var idx = m_faces[fi].Indices();
        for (int k = 0; k < idx.Length; k++)
        {
          int a = topo[idx[k]], b = topo[idx[(k + 1) % idx.Length]];
          var key = a < b ? (a, b) : (b, a);
          if (!d.TryGetValue(key, out var list)) d[key] = list = new List<int>();
          list.Add(fi);
        }
      }
      return d;
    }

    internal Point3d[] FacePoints(int index) { return m_faces[index].Indices().Select(i => m_vertices[i]).ToArray(); }
    internal double FaceArea(int index) { return Brep.PolygonNormal(FacePoints(index)).Length; }

    internal override IEnumerable<Point3d> DefiningPoints() { return m_vertices; }
    internal override void ApplyTransform(Transform xform)
    {
      for (int i = 0; i < m_vertices.Count; i++) m_vertices[i] = xform * m_vertices[i];
      // Vertex normals are computed again from the moved faces. Normals set by hand are therefore
      // replaced, whereas Rhino transforms the existing normals.
      if (m_normals.Count > 0) Normals.ComputeNormals();
      if (m_face_normals.Count > 0) FaceNormals.ComputeFaceNormals();
    }
    internal override GeometryBase DuplicateShallowCopy()
    {
      var m = new Mesh();
      m.CopyFrom(this);
      return m;
    }
    public Mesh DuplicateMesh() { return (Mesh)Duplicate(); }
    public void CopyFrom(Mesh other)
    {
      m_vertices = new List<Point3d>(other.m_vertices); m_faces = new List<MeshFace>(other.m_faces);
      m_normals = new List<Vector3f>(other.m_normals); m_face_normals = new List<Vector3f>(other.m_face_normals);
      m_colors = new List<System.Drawing.Color>(other.m_colors);
      m_tcs = new List<Point2f>(other.m_tcs);
      m_surface_parameters = new List<Point2d>(other.m_surface_parameters);
      m_ngons = new List<MeshNgon>(other.m_ngons);
    }

    public void Append(Mesh other)
    {
      if (other == null) return;
      int offset = m_vertices.Count;
      m_vertices.AddRange(other.m_vertices);
      foreach (var f in other.m_faces) m_faces.Add(new MeshFace(f.A + offset, f.B + offset, f.C + offset, f.D + offset));
      if (m_normals.Count > 0 || other.m_normals.Count > 0) Normals.ComputeNormals();
      m_face_normals.Clear();
    }
    public void Append(IEnumerable<Mesh> meshes) { foreach (var m in meshes) Append(m); }

    /// <summary>Removes vertices no face uses.</summary>
    public bool Compact()
    {
      var used = new SortedSet<int>(m_faces.SelectMany(f => f.Indices()));
      var map = new Dictionary<int, int>();
      var verts = new List<Point3d>();
      foreach (var i in used) { map[i] = verts.Count; verts.Add(m_vertices[i]); }
      m_faces = m_faces.Select(f => new MeshFace(map[f.A], map[f.B], map[f.C], map[f.D])).ToList();
      m_vertices = verts;
      RemapNgonVertices(i => map[i]);
      if (m_normals.Count > 0) Normals.ComputeNormals();
      // Vertex colours are cleared here rather than remapped to the vertices that stay. Rhino's
      // Compact keeps the per-vertex data of the vertices it keeps.
      if (m_colors.Count > 0) m_colors.Clear();
      return true;
    }

    /// <summary>Merges vertices at the same location.</summary>
    public void Weld(double angleToleranceRadians)
    {
      // angleToleranceRadians is never read in this stub, so every vertex at exactly the same
      // point as an earlier one is merged. Rhino merges only where the vertex normals differ by no
      // more than the angle.
      var map = new int[m_vertices.Count];
      var verts = new List<Point3d>();
      for (int i = 0; i < m_vertices.Count; i++)
      {
        int j = verts.IndexOf(m_vertices[i]);
        if (j < 0) { j = verts.Count; verts.Add(m_vertices[i]); }
        map[i] = j;
      }
      m_vertices = verts;
      m_faces = m_faces.Select(f => new MeshFace(map[f.A], map[f.B], map[f.C], map[f.D])).ToList();
      RemapNgonVertices(i => map[i]);
      if (m_normals.Count > 0) Normals.ComputeNormals();
    }
    public bool UnifyNormals() { return UnifyFaceOrientation(); }
    /// <summary>As the three-flag Flip; the stand-in's n-gons keep no boundary direction of their own.</summary>
    public void Flip(bool vertexNormals, bool faceNormals, bool faceOrientation, bool ngonsBoundaryDirection) { Flip(vertexNormals, faceNormals, faceOrientation); }
    public void Flip(bool vertexNormals, bool faceNormals, bool faceOrientation)
    {
      if (faceOrientation) m_faces = m_faces.Select(f => f.Flip()).ToList();
      if (vertexNormals) m_normals = m_normals.Select(n => -n).ToList();
      if (faceNormals) m_face_normals = m_face_normals.Select(n => -n).ToList();
    }
    public bool RebuildNormals() { Normals.ComputeNormals(); FaceNormals.ComputeFaceNormals(); return true; }

    /// <summary>Pieces whose faces share vertex positions.</summary>
    public Mesh[] SplitDisjointPieces()
    {
      var uses = EdgeUses();
      var topo = Enumerable.Range(0, m_vertices.Count).Select(TopologyIndex).ToArray();
      var parent = Enumerable.Range(0, m_faces.Count).ToArray();
      int Find(int x) { while (parent[x] != x) x = parent[x] = parent[parent[x]]; return x; }
      var byVertex = new Dictionary<int, int>();
      for (int fi = 0; fi < m_faces.Count; fi++)
        foreach (var v in m_faces[fi].Indices())
        {
          int t = topo[v];
          if (byVertex.TryGetValue(t, out int other)) parent[Find(fi)] = Find(other); else byVertex[t] = fi;
        }
      var groups = Enumerable.Range(0, m_faces.Count).GroupBy(Find).ToList();
      var pieces = new List<Mesh>();
      foreach (var g in groups)
      {
        var m = new Mesh { m_vertices = new List<Point3d>(m_vertices), m_faces = g.Select(i => m_faces[i]).ToList() };
        m.Compact();
        pieces.Add(m);
      }
      return pieces.ToArray();
    }

    /// <summary>Pieces whose faces share vertices (by index): unwelded edges, whose ends are separate vertices, part them.</summary>
    public Mesh[] ExplodeAtUnweldedEdges()
    {
      var parent = Enumerable.Range(0, m_faces.Count).ToArray();
      int Find(int x) { while (parent[x] != x) x = parent[x] = parent[parent[x]]; return x; }
      var byVertex = new Dictionary<int, int>();
      for (int fi = 0; fi < m_faces.Count; fi++)
        foreach (var v in m_faces[fi].Indices())
        {
          if (byVertex.TryGetValue(v, out int other)) parent[Find(fi)] = Find(other); else byVertex[v] = fi;
        }
      var pieces = new List<Mesh>();
      foreach (var g in Enumerable.Range(0, m_faces.Count).GroupBy(Find))
      {
        var m = new Mesh { m_vertices = new List<Point3d>(m_vertices), m_faces = g.Select(i => m_faces[i]).ToList() };
        m.Compact();
        pieces.Add(m);
      }
      return pieces.ToArray();
    }

    /// <summary>Collapses each face whose measure is within the limits to its centre; returns the count.</summary>
    internal int CollapseFaces(Func<int, double> measure, double lessThan, double greaterThan)
    {
      int count = 0;
      var collapsed = new HashSet<int>();
      for (int fi = 0; fi < m_faces.Count; fi++)
      {
        double m = measure(fi);
        bool hit = (greaterThan > 0 && lessThan > 0) ? (m > greaterThan && m < lessThan) : greaterThan > 0 ? m > greaterThan : lessThan > 0 && m < lessThan;
        if (!hit) continue;
        var idx = m_faces[fi].Indices();
        if (idx.Any(collapsed.Contains)) continue;
        var c = new Point3d();
        foreach (var i in idx) c += m_vertices[i];
        c /= idx.Length;
        foreach (var i in idx)
        {
          var p = m_vertices[i];
          for (int k = 0; k < m_vertices.Count; k++) if (m_vertices[k] == p) { m_vertices[k] = c; collapsed.Add(k); }
        }
        count++;
      }
      if (count > 0)
      {
        Weld(Math.PI);
        m_faces = m_faces.Where(f => f.IsValid(m_vertices.Count)).Select(f => f.IsQuad && (f.C == f.D || f.D == f.A) ? new MeshFace(f.A, f.B, f.C) : f).Where(f => f.IsValid(m_vertices.Count)).ToList();
        Compact();
      }
      return count;
    }
    public int CollapseFacesByArea(double lessThanArea, double greaterThanArea) { return CollapseFaces(FaceArea, lessThanArea, greaterThanArea); }
    public int CollapseFacesByEdgeLength(bool bGreaterThan, double edgeLength)
    {
      return CollapseFaces(fi => { var p = FacePoints(fi); double m = double.MaxValue, M = 0; for (int k = 0; k < p.Length; k++) { double l = p[k].DistanceTo(p[(k + 1) % p.Length]); m = Math.Min(m, l); M = Math.Max(M, l); } return bGreaterThan ? M : m; },
        bGreaterThan ? 0 : edgeLength, bGreaterThan ? edgeLength : 0);
    }
    public int CollapseFacesByByAspectRatio(double aspectRatio) { return CollapseFaces(fi => Faces.GetFaceAspectRatio(fi), 0, aspectRatio); }

    public Mesh Offset(double distance) { var m = DuplicateMesh(); m.Normals.ComputeNormals(); for (int i = 0; i < m.m_vertices.Count; i++) m.m_vertices[i] += new Vector3d(m.m_normals[i]) * distance; return m; }
    public bool Reduce(int desiredPolygonCount, bool allowDistortion, int accuracy, bool normalizeSize) { return Reduce(new ReduceMeshParameters { DesiredPolygonCount = desiredPolygonCount, AllowDistortion = allowDistortion, Accuracy = accuracy, NormalizeMeshSize = normalizeSize }, false); }
    /// <summary>
    /// In this stub this always returns false and leaves the mesh unchanged. Rhino moves open face
    /// edges to meet adjacent edges within the distance.
    /// </summary>
    public bool MatchEdges(double distance, bool rachet) { return false; }

    public double Area() { return Enumerable.Range(0, m_faces.Count).Sum(FaceArea); }

    // ---- construction
    public static Mesh CreateFromPlane(Plane plane, Interval xInterval, Interval yInterval, int xCount, int yCount)
    {
      if (xCount < 1 || yCount < 1) return null;
      var m = new Mesh();
      for (int j = 0; j <= yCount; j++)
        for (int i = 0; i <= xCount; i++)
          m.m_vertices.Add(plane.PointAt(xInterval.ParameterAt((double)i / xCount), yInterval.ParameterAt((double)j / yCount)));
      for (int j = 0; j < yCount; j++)
        for (int i = 0; i < xCount; i++)
        {
          int a = j * (xCount + 1) + i;
          m.m_faces.Add(new MeshFace(a, a + 1, a + xCount + 2, a + xCount + 1));
        }
      m.Normals.ComputeNormals();
      return m;
    }
    public static Mesh CreateFromBox(BoundingBox box, int xCount, int yCount, int zCount) { return CreateFromBox(box.GetCorners(), xCount, yCount, zCount); }
    public static Mesh CreateFromBox(Box box, int xCount, int yCount, int zCount) { return CreateFromBox(box.GetCorners(), xCount, yCount, zCount); }
    /// <summary>Six grids, one per side of the box with the 8 corners (bounding-box order), welded.</summary>
    public static Mesh CreateFromBox(IEnumerable<Point3d> corners, int xCount, int yCount, int zCount)
    {
      var c = corners.ToArray();
      if (c.Length != 8 || xCount < 1 || yCount < 1 || zCount < 1) return null;
      var m = new Mesh();
      void Side(Point3d o, Point3d u, Point3d v, Point3d uv, int nu, int nv)
      {
        int start = m.m_vertices.Count;
        for (int j = 0; j <= nv; j++)
          for (int i = 0; i <= nu; i++)
          {
            double s = (double)i / nu, t = (double)j / nv;
            m.m_vertices.Add(Point3d.Interpolate(Point3d.Interpolate(o, u, s), Point3d.Interpolate(v, uv, s), t));
          }
        for (int j = 0; j < nv; j++)
          for (int i = 0; i < nu; i++)
          {
            int a = start + j * (nu + 1) + i;
            m.m_faces.Add(new MeshFace(a, a + 1, a + nu + 2, a + nu + 1));
          }
      }
      Side(c[0], c[3], c[1], c[2], yCount, xCount);      // bottom, facing down
      Side(c[4], c[5], c[7], c[6], xCount, yCount);      // top
      Side(c[0], c[1], c[4], c[5], xCount, zCount);      // front
      Side(c[1], c[2], c[5], c[6], yCount, zCount);      // right
      Side(c[2], c[3], c[6], c[7], xCount, zCount);      // back
      Side(c[3], c[0], c[7], c[4], yCount, zCount);      // left
      m.Weld(Math.PI);
      m.Normals.ComputeNormals();
      return m;
    }
    /// <summary>The planar faces of a brep, each fanned into triangles (quads kept).</summary>
    public static Mesh[] CreateFromBrep(Brep brep, MeshingParameters meshingParameters)
    {
      if (brep == null) return null;
      var list = new List<Mesh>();
      // Of the meshing parameters, this stub reads only MaximumEdgeLength. Rhino also applies the
      // density, angle and other settings.
      for (int fi = 0; fi < brep.m_faces.Count; fi++)
      {
        var f = brep.m_faces[fi];
        // A face that keeps a curved surface is meshed over the surface.
        if (brep.m_face_surfaces.TryGetValue(fi, out var surface) && !surface.IsPlanar())
        {
          list.Add(SurfaceGrid(surface));
          continue;
        }
        // A planar face with a maximum edge length is triangulated inside (Mesh.MaximumEdgeLength.cs).
        if (meshingParameters != null && meshingParameters.MaximumEdgeLength > 0
          && CreateFromPlanarPolygon(f, meshingParameters.MaximumEdgeLength, meshingParameters.MaximumEdgeLength * 1e-6) is Mesh refined)
        {
          list.Add(refined);
          continue;
        }
        var m = new Mesh();
        m.m_vertices.AddRange(f);
        if (f.Count == 4) m.m_faces.Add(new MeshFace(0, 1, 2, 3));
        else for (int i = 1; i + 1 < f.Count; i++) m.m_faces.Add(new MeshFace(0, i, i + 1));
        m.Normals.ComputeNormals();
        list.Add(m);
      }
      return list.ToArray();
    }
    public static Mesh[] CreateFromBrep(Brep brep) { return CreateFromBrep(brep, null); }
    /// <summary>The control net of a subdivision object.</summary>
    /// <summary>A latitude/longitude quad mesh of the sphere with triangles at the poles.</summary>
    public static Mesh CreateFromSphere(Sphere sphere, int xCount, int yCount)
    {
      if (!sphere.IsValid || xCount < 3 || yCount < 2) return null;
      var m = new Mesh();
      m.m_vertices.Add(sphere.SouthPole);
      for (int j = 1; j < yCount; j++)
        for (int i = 0; i < xCount; i++)
          m.m_vertices.Add(sphere.PointAt(2 * Math.PI * i / xCount, -0.5 * Math.PI + Math.PI * j / yCount));
      m.m_vertices.Add(sphere.NorthPole);
      int north = m.m_vertices.Count - 1;
      for (int i = 0; i < xCount; i++) m.Faces.AddFace(0, 1 + (i + 1) % xCount, 1 + i);
      for (int j = 0; j < yCount - 2; j++)
        for (int i = 0; i < xCount; i++)
        {
          int a = 1 + j * xCount + i, b = 1 + j * xCount + (i + 1) % xCount;
          m.Faces.AddFace(a, b, b + xCount, a + xCount);
        }
      int top = 1 + (yCount - 2) * xCount;
      for (int i = 0; i < xCount; i++) m.Faces.AddFace(top + i, top + (i + 1) % xCount, north);
      m.Normals.ComputeNormals();
      return m;
    }
    /// <summary>A fan over the closed planar boundary: its polyline, or 64 segments along a smooth curve.</summary>
    public static Mesh CreateFromPlanarBoundary(Curve boundary, MeshingParameters parameters, double tolerance)
    {
      // The parameters and tolerance are not read here. Rhino triangulates any simple planar
      // boundary, while the fan made by CreateFromClosedPolyline can overlap itself when the
      // boundary is not star-shaped about its first point.
      if (boundary == null || !boundary.IsClosed) return null;
      if (!boundary.TryGetPolyline(out Polyline pl))
      {
        var d = boundary.Domain;
        pl = new Polyline();
        for (int i = 0; i < 64; i++) pl.Add(boundary.PointAt(d.ParameterAt(i / 64.0)));
        pl.Add(pl[0]);
      }
      return CreateFromClosedPolyline(pl);
    }
    /// <summary>A fan of triangles over a closed convex (or star-shaped about its first point) polyline.</summary>
    public static Mesh CreateFromClosedPolyline(Polyline polyline)
    {
      if (polyline == null || !polyline.IsClosed || polyline.Count < 4) return null;
      var m = new Mesh();
      for (int i = 0; i < polyline.Count - 1; i++) m.m_vertices.Add(polyline[i]);
      for (int i = 1; i + 1 < m.m_vertices.Count; i++) m.Faces.AddFace(0, i, i + 1);
      // The fan is one polygon of the mesh: an n-gon of its faces, bounded by the polyline's corners.
      if (m.m_faces.Count > 1) m.Ngons.AddNgon(MeshNgon.Create(Enumerable.Range(0, m.m_vertices.Count).ToList(), Enumerable.Range(0, m.m_faces.Count).ToList()));
      m.Normals.ComputeNormals();
      return m;
    }
    /// <summary>The closest point on the faces (within maximumDistance when above zero); null when none is that close.</summary>
    public MeshPoint ClosestMeshPoint(Point3d testPoint, double maximumDistance)
    {
      MeshPoint best = null; double bestD = double.MaxValue;
      for (int i = 0; i < m_faces.Count; i++)
      {
        var f = m_faces[i];
        Point3d a = m_vertices[f.A], b = m_vertices[f.B], c = m_vertices[f.C];
        var q = ClosestPointUtil.OnTriangle(testPoint, a, b, c, out double wa, out double wb, out double wc);
        double d = q.DistanceTo(testPoint);
        if (d < bestD) { bestD = d; best = new MeshPoint(this, i, q, new[] { wa, wb, wc, 0.0 }); }
        if (f.IsQuad)
        {
          Point3d dd = m_vertices[f.D];
          q = ClosestPointUtil.OnTriangle(testPoint, a, c, dd, out wa, out wc, out double wd);
          d = q.DistanceTo(testPoint);
          if (d < bestD) { bestD = d; best = new MeshPoint(this, i, q, new[] { wa, 0.0, wc, wd }); }
        }
      }
      if (best == null || (maximumDistance > 0 && bestD > maximumDistance)) return null;
      return best;
    }
    public Point3d ClosestPoint(Point3d testPoint) { return ClosestMeshPoint(testPoint, 0)?.Point ?? Point3d.Unset; }
    public int ClosestPoint(Point3d testPoint, out Point3d pointOnMesh, double maxDistance)
    {
      var mp = ClosestMeshPoint(testPoint, maxDistance);
      pointOnMesh = mp?.Point ?? Point3d.Unset;
      return mp?.FaceIndex ?? -1;
    }
    /// <summary>The closest point and the normal there; the index of its face, or -1 when none lies within maxDistance (0: no limit).</summary>
    public int ClosestPoint(Point3d testPoint, out Point3d pointOnMesh, out Vector3d normalAtPoint, double maxDistance)
    {
      var mp = ClosestMeshPoint(testPoint, maxDistance);
      pointOnMesh = mp?.Point ?? Point3d.Unset;
      normalAtPoint = mp == null ? Vector3d.Unset : NormalAt(mp);
      return mp?.FaceIndex ?? -1;
    }
    /// <summary>The normal at a point of a face: the blended vertex normals, else the face normal.</summary>
    public Vector3d NormalAt(MeshPoint meshPoint) { return meshPoint == null ? Vector3d.Unset : NormalAt(meshPoint.FaceIndex, meshPoint.T[0], meshPoint.T[1], meshPoint.T[2], meshPoint.T[3]); }
    public Vector3d NormalAt(int faceIndex, double t0, double t1, double t2, double t3)
    {
      if (faceIndex < 0 || faceIndex >= m_faces.Count) return Vector3d.Unset;
      var f = m_faces[faceIndex];
      if (m_normals.Count == m_vertices.Count)
      {
        var n = new Vector3d(m_normals[f.A]) * t0 + new Vector3d(m_normals[f.B]) * t1 + new Vector3d(m_normals[f.C]) * t2 + (f.IsQuad ? new Vector3d(m_normals[f.D]) * t3 : Vector3d.Zero);
        if (n.Unitize()) return n;
      }
      var fn = Vector3d.CrossProduct(m_vertices[f.B] - m_vertices[f.A], m_vertices[f.C] - m_vertices[f.A]);
      fn.Unitize();
      return fn;
    }
    /// <summary>The extrusion's polygon faces as a mesh, else a grid over its surface.</summary>
    public static Mesh CreateFromExtrusion(Extrusion extrusion, MeshingParameters meshingParameters)
    {
      if (extrusion == null) return null;
      var brep = extrusion.ToBrep();
      if (brep != null)
      {
        var parts = CreateFromBrep(brep, meshingParameters);
        if (parts == null || parts.Length == 0) return null;
        var m = new Mesh();
        foreach (var p in parts) m.Append(p);
        return m;
      }
      return CreateFromSurface(extrusion, meshingParameters);
    }
    /// <summary>The limit surface of a subdivision object is not evaluated: null.</summary>
    public static Mesh CreateFromSubD(SubD subd) { return null; }
    public static Mesh CreateFromSubD(SubD subd, int displayDensity) { return null; }
    public static Mesh CreateFromSubD(SubD subd, SubDDisplayParameters.Density density) { return CreateFromSubD(subd, (int)density); }
    /// <summary>The mesh of the surface's one-face brep, else a grid of quads sampled over the surface's domain.</summary>
    public static Mesh CreateFromSurface(Surface surface) { return CreateFromSurface(surface, null); }
    public static Mesh CreateFromSurface(Surface surface, MeshingParameters meshingParameters)
    {
      if (surface == null) return null;
      var brep = surface.ToBrep();
      if (brep != null) { var parts = CreateFromBrep(brep, meshingParameters); if (parts != null && parts.Length == 1) return parts[0]; }
      return SurfaceGrid(surface);
    }
    /// <summary>A grid of quads sampled over the surface's domain.</summary>
    static Mesh SurfaceGrid(Surface surface)
    {
      // In this stub the grid is always 16 by 16 quads, whatever the meshing parameters. In Rhino
      // the density follows those parameters.
      const int n = 16;
      var du = surface.Domain(0); var dv = surface.Domain(1);
      var m = new Mesh();
      for (int j = 0; j <= n; j++)
        for (int i = 0; i <= n; i++)
        {
          m.m_vertices.Add(surface.PointAt(du.ParameterAt((double)i / n), dv.ParameterAt((double)j / n)));
          m.m_tcs.Add(new Point2f((double)i / n, (double)j / n));
        }
      for (int j = 0; j < n; j++)
        for (int i = 0; i < n; i++)
        {
          int a = j * (n + 1) + i;
          m.Faces.AddFace(a, a + 1, a + n + 2, a + n + 1);
        }
      m.Normals.ComputeNormals();
      return m;
    }
    public static Mesh CreateFromSubDControlNet(SubD subd) { return subd?.m_net == null ? null : (Mesh)subd.m_net.Duplicate(); }
  }
}
