// Stand-in for the host's point cloud: a list of points with optional normals, colours and values.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;

namespace Rhino.Geometry
{
  [Serializable]
  public class PointCloud : GeometryBase, IEnumerable<PointCloudItem>
  {
    internal readonly List<Point3d> m_points = new List<Point3d>();
    internal readonly List<Vector3d> m_normals = new List<Vector3d>();
    internal readonly List<Color> m_colors = new List<Color>();
    internal readonly List<bool> m_hidden = new List<bool>();
    internal readonly List<double> m_values = new List<double>();

    public PointCloud() { }
    public PointCloud(IEnumerable<Point3d> points) { m_points.AddRange(points); }
    /// <summary>A cloud of the mesh vertices, with their normals and colours where the mesh has them.</summary>
    public static PointCloud CreateFromMesh(Mesh mesh)
    {
      if (mesh == null) return null;
      var pc = new PointCloud();
      int n = mesh.m_vertices.Count;
      bool normals = mesh.m_normals.Count == n, colors = mesh.m_colors.Count == n;
      for (int i = 0; i < n; i++)
      {
        if (normals && colors) pc.Add(mesh.m_vertices[i], (Vector3d)mesh.m_normals[i], mesh.m_colors[i]);
        else if (normals) pc.Add(mesh.m_vertices[i], (Vector3d)mesh.m_normals[i]);
        else if (colors) pc.Add(mesh.m_vertices[i], mesh.m_colors[i]);
        else pc.Add(mesh.m_vertices[i]);
      }
      return pc;
    }
    public Mesh ShrinkWrap(ShrinkWrapParameters parameters)
    {
      return Mesh.ShrinkWrap(this, parameters, System.Threading.CancellationToken.None);
    }
    public PointCloud(PointCloud other)
    {
      m_points.AddRange(other.m_points); m_normals.AddRange(other.m_normals); m_colors.AddRange(other.m_colors);
      m_hidden.AddRange(other.m_hidden); m_values.AddRange(other.m_values);
    }

    public override DocObjects.ObjectType ObjectType => DocObjects.ObjectType.PointSet;
    public int Count => m_points.Count;
    public PointCloudItem this[int index] => new PointCloudItem(this, index);
    public bool ContainsNormals => m_normals.Count == m_points.Count && m_points.Count > 0;
    public bool ContainsColors => m_colors.Count == m_points.Count && m_points.Count > 0;
    public bool ContainsHiddenFlags => m_hidden.Count == m_points.Count && m_points.Count > 0;
    public bool ContainsPointValues => m_values.Count == m_points.Count && m_points.Count > 0;
    public int HiddenPointCount => m_hidden.Count(h => h);

    internal void EnsureNormals() { while (m_normals.Count < m_points.Count) m_normals.Add(Vector3d.Zero); }
    internal void EnsureColors() { while (m_colors.Count < m_points.Count) m_colors.Add(Color.Black); }

    public void Add(Point3d point) { m_points.Add(point); }
    public void Add(Point3d point, Vector3d normal) { EnsureNormals(); m_points.Add(point); m_normals.Add(normal); }
    public void Add(Point3d point, Color color) { EnsureColors(); m_points.Add(point); m_colors.Add(color); }
    public void Add(Point3d point, Vector3d normal, Color color) { EnsureNormals(); EnsureColors(); m_points.Add(point); m_normals.Add(normal); m_colors.Add(color); }
    public void AddRange(IEnumerable<Point3d> points) { m_points.AddRange(points); }
    public void AddRange(IEnumerable<Point3d> points, IEnumerable<Color> colors) { EnsureColors(); m_points.AddRange(points); m_colors.AddRange(colors); }
    public void AddRange(IEnumerable<Point3d> points, IEnumerable<Vector3d> normals) { EnsureNormals(); m_points.AddRange(points); m_normals.AddRange(normals); }
    public void AddRange(IEnumerable<Point3d> points, IEnumerable<Vector3d> normals, IEnumerable<Color> colors)
    { EnsureNormals(); EnsureColors(); m_points.AddRange(points); m_normals.AddRange(normals); m_colors.AddRange(colors); }
    public void Merge(PointCloud other)
    {
      bool n = ContainsNormals || other.ContainsNormals, c = ContainsColors || other.ContainsColors;
      if (n) { EnsureNormals(); other.EnsureNormals(); }
      if (c) { EnsureColors(); other.EnsureColors(); }
      m_points.AddRange(other.m_points);
      if (n) m_normals.AddRange(other.m_normals);
      if (c) m_colors.AddRange(other.m_colors);
    }
    public void RemoveAt(int index)
    {
      m_points.RemoveAt(index);
      if (m_normals.Count > index) m_normals.RemoveAt(index);
      if (m_colors.Count > index) m_colors.RemoveAt(index);
      if (m_hidden.Count > index) m_hidden.RemoveAt(index);
      if (m_values.Count > index) m_values.RemoveAt(index);
    }
    public int RemoveRange(IEnumerable<int> indices)
    {
      int n = 0;
      foreach (var i in indices.Distinct().OrderByDescending(i => i)) { RemoveAt(i); n++; }
      return n;
    }
    public void ClearColors() { m_colors.Clear(); }
    public void ClearNormals() { m_normals.Clear(); }
    public void ClearPointValues() { m_values.Clear(); }
    public void ClearHiddenFlags() { m_hidden.Clear(); }
    /// <summary>Points on the positive side of the plane (or on it) go to above, the others to below.</summary>
    public bool Split(Plane plane, out PointCloud above, out PointCloud below)
    {
      above = new PointCloud(); below = new PointCloud();
      for (int i = 0; i < Count; i++)
      {
        var target = plane.DistanceTo(m_points[i]) >= 0 ? above : below;
        target.m_points.Add(m_points[i]);
        if (ContainsNormals) target.m_normals.Add(m_normals[i]);
        if (ContainsColors) target.m_colors.Add(m_colors[i]);
        if (ContainsHiddenFlags) target.m_hidden.Add(m_hidden[i]);
        if (ContainsPointValues) target.m_values.Add(m_values[i]);
      }
      return true;
    }
    public bool ExpertGetValues(int index, out Point3d point, out Vector3d normal, out Color color, out double value, out bool hidden)
    {
      point = Point3d.Unset; normal = Vector3d.Unset; color = Color.Empty; value = RhinoMath.UnsetValue; hidden = false;
      if (index < 0 || index >= Count) return false;
      point = m_points[index];
      if (ContainsNormals) normal = m_normals[index];
      if (ContainsColors) color = m_colors[index];
      if (ContainsPointValues) value = m_values[index];
      if (ContainsHiddenFlags) hidden = m_hidden[index];
      return true;
    }
    public Point3d[] GetPoints() { return m_points.ToArray(); }
    public double[] GetPointValues() { return m_values.ToArray(); }
    public Vector3d[] GetNormals() { return m_normals.ToArray(); }
    public Color[] GetColors() { return m_colors.ToArray(); }
    public Point3d PointAt(int index) { return m_points[index]; }
    public int ClosestPoint(Point3d testPoint) { return Rhino.Collections.Point3dList.ClosestIndexInList(m_points, testPoint); }
    /// <summary>Section curves of the points near a plane: not modelled here (plain failure: null).</summary>
    public Curve[] CreateSectionCurve(Plane plane, double absoluteTolerance, double maxDistance, double minDistance, bool openCurves, bool createSpline, bool createPolyline, double curveTolerance) { return null; }
    /// <summary>Contour curves of the points along a line: not modelled here (plain failure: null).</summary>
    public Curve[] CreateContourCurves(Point3d contourStart, Point3d contourEnd, double interval, double absoluteTolerance, double maxDistance, double minDistance, bool openCurves, bool createSpline, bool createPolyline, double curveTolerance) { return null; }
    public PointCloud GetRandomSubsample(uint numberOfPoints, System.Threading.CancellationToken cancelToken) { return GetRandomSubsample(numberOfPoints, cancelToken, null); }
    public PointCloud GetRandomSubsample(uint numberOfPoints, System.Threading.CancellationToken cancelToken, IProgress<double> progress)
    {
      cancelToken.ThrowIfCancellationRequested();
      var pc = GetRandomSubsample(numberOfPoints);
      progress?.Report(1.0);
      return pc;
    }
    public PointCloud GetRandomSubsample(uint numberOfPoints)
    {
      var rnd = new Random(1);
      var idx = Enumerable.Range(0, Count).OrderBy(i => rnd.Next()).Take((int)Math.Min(numberOfPoints, (uint)Count)).OrderBy(i => i).ToList();
      var pc = new PointCloud();
      foreach (var i in idx)
      {
        pc.m_points.Add(m_points[i]);
        if (ContainsNormals) pc.m_normals.Add(m_normals[i]);
        if (ContainsColors) pc.m_colors.Add(m_colors[i]);
      }
      return pc;
    }

    public IEnumerator<PointCloudItem> GetEnumerator() { for (int i = 0; i < Count; i++) yield return new PointCloudItem(this, i); }
    IEnumerator IEnumerable.GetEnumerator() { return GetEnumerator(); }

    internal override IEnumerable<Point3d> DefiningPoints() { return m_points; }
    internal override void ApplyTransform(Transform xform)
    {
      for (int i = 0; i < m_points.Count; i++) m_points[i] = xform * m_points[i];
      for (int i = 0; i < m_normals.Count; i++) { var n = xform * m_normals[i]; n.Unitize(); m_normals[i] = n; }
    }
    internal override GeometryBase DuplicateShallowCopy() { return new PointCloud(this); }
  }
}
