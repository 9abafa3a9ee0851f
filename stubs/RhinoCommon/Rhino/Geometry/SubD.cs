// Stand-in for the host's subdivision object: it keeps its control net; the limit surface is not evaluated.
using System;
using System.Collections.Generic;

namespace Rhino.Geometry
{
  [Serializable]
  public class SubD : GeometryBase
  {
    internal Mesh m_net;
    /// <summary>The faces' own colours, by face index.</summary>
    internal System.Collections.Generic.Dictionary<int, System.Drawing.Color> m_face_colors = new System.Collections.Generic.Dictionary<int, System.Drawing.Color>();

    public SubD() { }

    public override DocObjects.ObjectType ObjectType => DocObjects.ObjectType.SubD;
    public static SubD Empty => new SubD();
    public override bool IsValid => base.IsValid && m_net != null && m_net.Faces.Count > 0;
    public override bool HasBrepForm => false;

    /// <summary>A subdivision object whose control net is the mesh.</summary>
    public static SubD CreateFromMesh(Mesh mesh) { return CreateFromMesh(mesh, SubDCreationOptions.Smooth); }
    public static SubD CreateFromMesh(Mesh mesh, SubDCreationOptions options)
    {
      if (mesh == null || mesh.Faces.Count == 0) return null;
      return new SubD { m_net = (Mesh)mesh.Duplicate() };
    }
    /// <summary>A subdivision cylinder whose control net is the cylinder's side (and caps, unless the style is None).</summary>
    public static SubD CreateFromCylinder(Cylinder cylinder, uint circumferenceFaceCount, uint heightFaceCount, SubDEndCapStyle endCapStyle, SubDEdgeTag endCapEdgeTag, SubDComponentLocation radiusLocation)
    {
      bool caps = endCapStyle != SubDEndCapStyle.None && endCapStyle != SubDEndCapStyle.Unset;
      var mesh = Mesh.CreateFromCylinder(cylinder, (int)heightFaceCount, (int)circumferenceFaceCount, caps, caps, endCapStyle == SubDEndCapStyle.Quads);
      return mesh == null ? null : CreateFromMesh(mesh);
    }
    /// <summary>Fitting a subdivision object to a surface is not available: null.</summary>
    public static SubD CreateFromSurface(Surface surface, SubDFromSurfaceMethods method, bool corners) { return null; }
    /// <summary>The limit surface is not evaluated, so there is no brep form: null.</summary>
    public Brep ToBrep(SubDToBrepOptions options) { return null; }
    public Brep ToBrep() { return null; }
    public Collections.SubDFaceList Faces => new Collections.SubDFaceList(this);
    /// <summary>Nothing is cached: the control net is all there is.</summary>
    public void UpdateSurfaceMeshCache(bool lazyUpdate) { }
    public void ClearEvaluationCache() { }
    public void CopyEvaluationCache(SubD source) { }
    /// <summary>Reverses the orientation of the control net's faces.</summary>
    public bool Flip() { if (m_net == null) return false; m_net.Flip(true, true, true); return true; }
    /// <summary>The control net's edges as lines (each edge once).</summary>
    public Curve[] DuplicateEdgeCurves()
    {
      if (m_net == null) return new Curve[0];
      var seen = new HashSet<(int, int)>();
      var result = new List<Curve>();
      foreach (var f in m_net.m_faces)
      {
        var idx = f.IsQuad ? new[] { f.A, f.B, f.C, f.D } : new[] { f.A, f.B, f.C };
        for (int i = 0; i < idx.Length; i++)
        {
          int a = idx[i], b = idx[(i + 1) % idx.Length];
          if (!seen.Add((Math.Min(a, b), Math.Max(a, b)))) continue;
          result.Add(new LineCurve(m_net.m_vertices[a], m_net.m_vertices[b]));
        }
      }
      return result.ToArray();
    }
    /// <summary>The control net's edges as vertex index pairs (each edge once), in the order of DuplicateEdgeCurves.</summary>
    internal List<(int From, int To)> NetEdges()
    {
      var seen = new HashSet<(int, int)>();
      var result = new List<(int, int)>();
      if (m_net == null) return result;
      foreach (var f in m_net.m_faces)
      {
        var idx = f.IsQuad ? new[] { f.A, f.B, f.C, f.D } : new[] { f.A, f.B, f.C };
        for (int i = 0; i < idx.Length; i++)
        {
          int a = idx[i], b = idx[(i + 1) % idx.Length];
          if (seen.Add((Math.Min(a, b), Math.Max(a, b)))) result.Add((a, b));
        }
      }
      return result;
    }
    public bool SurfaceMeshCacheExists(bool textureCoordinatesExist, bool curvatureExists, bool colorsExist) { return false; }
    public bool IsSolid => m_net != null && m_net.IsClosed;
    public Collections.SubDVertexList Vertices => new Collections.SubDVertexList(this);
    public Collections.SubDEdgeList Edges => new Collections.SubDEdgeList(this);
    public int FaceCount => m_net?.Faces.Count ?? 0;
    /// <summary>The vertex, edge or face the index names, or null when the object has no such component.</summary>
    public SubDComponent ComponentFromComponentIndex(ComponentIndex componentIndex)
    {
      int count;
      switch (componentIndex.ComponentIndexType)
      {
        case ComponentIndexType.SubdVertex: count = Vertices.Count; break;
        case ComponentIndexType.SubdEdge: count = Edges.Count; break;
        case ComponentIndexType.SubdFace: count = FaceCount; break;
        default: return null;
      }
      if (componentIndex.Index < 0 || componentIndex.Index >= count) return null;
      return componentIndex.ComponentIndexType == ComponentIndexType.SubdEdge ? new SubDEdge(this, componentIndex.Index) : new SubDComponent(componentIndex);
    }
    /// <summary>The closest point on the control net (the limit surface is not evaluated); false when none lies within maximumDistance (0: no limit).</summary>
    public bool ClosestPoint(Point3d point, out Point3d closestPoint, out SubDComponentParameter sdComponentParameter, double maximumDistance)
    {
      closestPoint = Point3d.Unset;
      sdComponentParameter = default(SubDComponentParameter);
      if (m_net == null) return false;
      int face = m_net.ClosestPoint(point, out closestPoint, maximumDistance);
      if (face < 0) return false;
      sdComponentParameter = new SubDComponentParameter(new ComponentIndex(ComponentIndexType.SubdFace, face)) { m_point = closestPoint };
      return true;
    }
    /// <summary>ClosestPoint for each point in turn; a point with none within maximumDistance gets Unset.</summary>
    public void ClosestPoints(IEnumerable<Point3d> points, out Point3d[] closestPoints, out SubDComponentParameter[] sdComponentParameters, double maximumDistance)
    {
      var cps = new List<Point3d>(); var pars = new List<SubDComponentParameter>();
      foreach (var p in points)
      {
        if (!ClosestPoint(p, out var cp, out var par, maximumDistance)) { cp = Point3d.Unset; par = SubDComponentParameter.Unset; }
        cps.Add(cp); pars.Add(par);
      }
      closestPoints = cps.ToArray(); sdComponentParameters = pars.ToArray();
    }
    /// <summary>The point a component parameter stands for (on the control net); false when it is unset.</summary>
    public bool Evaluate(SubDComponentParameter parameter, out Point3d point)
    {
      point = parameter.IsSet ? parameter.m_point : Point3d.Unset;
      return parameter.IsSet && point.IsValid;
    }
    /// <summary>The point and the normal of the control net face there.</summary>
    public bool Evaluate(SubDComponentParameter parameter, out Point3d point, out Vector3d normal)
    {
      normal = Vector3d.Unset;
      if (!Evaluate(parameter, out point) || m_net == null || parameter.ComponentIndex.ComponentIndexType != ComponentIndexType.SubdFace) return false;
      m_net.FaceNormals.ComputeFaceNormals();
      normal = new Vector3d(m_net.FaceNormals[parameter.ComponentIndex.Index]);
      return normal.Unitize();
    }

    internal override IEnumerable<Point3d> DefiningPoints()
    {
      if (m_net == null) yield break;
      for (int i = 0; i < m_net.Vertices.Count; i++) yield return m_net.Vertices.Point3dAt(i);
    }
    internal override void ApplyTransform(Transform xform) { m_net?.Transform(xform); }
    internal override GeometryBase DuplicateShallowCopy() { var s = (SubD)base.DuplicateShallowCopy(); s.m_net = (Mesh)m_net?.Duplicate(); s.m_face_colors = new System.Collections.Generic.Dictionary<int, System.Drawing.Color>(m_face_colors); return s; }
  }
}
