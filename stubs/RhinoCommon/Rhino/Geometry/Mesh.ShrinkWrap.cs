// Stand-in for the host's ShrinkWrap mesher: the inputs are wrapped in the convex hull of their
// points, whose vertices are then moved along their normals by the offset.
using System.Collections.Generic;
using System.Linq;
using System.Threading;

namespace Rhino.Geometry
{
  public partial class Mesh
  {
    /// <summary>
    /// In this stub the cancellation token is never read. In Rhino the token can cancel the wrap.
    /// </summary>
    public static Mesh ShrinkWrap(PointCloud pointCloud, ShrinkWrapParameters parameters, CancellationToken cancellationToken)
    {
      return pointCloud == null ? null : ShrinkWrapPoints(pointCloud.GetPoints(), parameters);
    }
    public static Mesh ShrinkWrap(IEnumerable<Mesh> meshes, ShrinkWrapParameters parameters, CancellationToken cancellationToken)
    {
      return meshes == null ? null : ShrinkWrapPoints(meshes.Where(m => m != null).SelectMany(m => m.Vertices.ToPoint3dArray()), parameters);
    }
    public static Mesh ShrinkWrap(IEnumerable<Mesh> meshes, ShrinkWrapParameters parameters)
    {
      return ShrinkWrap(meshes, parameters, CancellationToken.None);
    }
    public Mesh ShrinkWrap(ShrinkWrapParameters parameters)
    {
      return ShrinkWrap(new[] { this }, parameters, CancellationToken.None);
    }
    /// <summary>Wraps points of any geometry: mesh and point-cloud points, brep and extrusion render meshes, curve divisions.</summary>
    public static Mesh ShrinkWrap(IEnumerable<GeometryBase> geometry, ShrinkWrapParameters parameters, MeshingParameters meshingParameters, CancellationToken cancellationToken)
    {
      if (geometry == null) return null;
      var points = new List<Point3d>();
      foreach (var g in geometry)
      {
        switch (g)
        {
          case Mesh m: points.AddRange(m.Vertices.ToPoint3dArray()); break;
          case PointCloud pc: points.AddRange(pc.GetPoints()); break;
          case Point pt: points.Add(pt.Location); break;
          case Brep b: foreach (var m in CreateFromBrep(b, meshingParameters) ?? new Mesh[0]) points.AddRange(m.Vertices.ToPoint3dArray()); break;
          case Extrusion e: { var b = e.ToBrep(); if (b != null) foreach (var m in CreateFromBrep(b, meshingParameters) ?? new Mesh[0]) points.AddRange(m.Vertices.ToPoint3dArray()); break; }
          case Curve c: { var t = c.DivideByCount(64, true); if (t != null) points.AddRange(t.Select(c.PointAt)); break; }
        }
      }
      return ShrinkWrapPoints(points, parameters);
    }
    static Mesh ShrinkWrapPoints(IEnumerable<Point3d> points, ShrinkWrapParameters parameters)
    {
      var hull = CreateConvexHull3D(points, out _, RhinoMath.SqrtEpsilon, 0.0);
      if (hull == null) return null;
      // Only Offset is read from the parameters here. Rhino's wrap also follows its other
      // settings, such as the target edge length.
      var offset = parameters?.Offset ?? 0.0;
      if (offset != 0.0 && hull.Normals.ComputeNormals())
      {
        for (int i = 0; i < hull.Vertices.Count; i++)
          hull.Vertices.SetVertex(i, hull.Vertices.Point3dAt(i) + (Vector3d)hull.Normals[i] * offset);
      }
      return hull;
    }
  }
}
