// Stand-in for the host's silhouette computation, for geometry made of planar faces (meshes and
// polygon breps): the edges where the faces turn from one side of the draft angle to the other.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;

namespace Rhino.Geometry
{
  public class Silhouette
  {
    internal Silhouette(Curve curve) { Curve = curve; }
    public Curve Curve { get; }
    public ComponentIndex GeometryComponentIndex { get; internal set; } = ComponentIndex.Unset;
    public SilhouetteType SilhouetteType { get; internal set; } = SilhouetteType.DraftCurve;

    static IEnumerable<(List<Point3d> face, Vector3d normal)> Faces(GeometryBase geometry)
    {
      if (geometry is Mesh mesh)
        for (int i = 0; i < mesh.Faces.Count; i++) { var f = mesh.FacePoints(i).ToList(); var n = Brep.PolygonNormal(f); n.Unitize(); yield return (f, n); }
      else if (geometry is Brep brep)
        foreach (var f in brep.m_faces) { var n = Brep.PolygonNormal(f); n.Unitize(); yield return (f, n); }
    }

    /// <summary>Edges shared by two faces whose angles to the direction lie on both sides of 90 degrees minus the draft angle.</summary>
    public static Silhouette[] ComputeDraftCurve(GeometryBase geometry, double draftAngle, Vector3d pullDirection, double tolerance, double angleToleranceRadians, CancellationToken cancelToken)
    {
      var dir = pullDirection; dir.Unitize();
      double threshold = Math.PI / 2 - draftAngle;
      var faces = Faces(geometry).ToList();
      var edges = new Dictionary<(Point3d, Point3d), List<int>>();
      for (int fi = 0; fi < faces.Count; fi++)
      {
        var f = faces[fi].face;
        for (int k = 0; k < f.Count; k++)
        {
          var a = f[k]; var b = f[(k + 1) % f.Count];
          var key = a.CompareTo(b) < 0 ? (a, b) : (b, a);
          if (!edges.TryGetValue(key, out var list)) edges[key] = list = new List<int>();
          list.Add(fi);
        }
      }
      var result = new List<Silhouette>();
      foreach (var kv in edges)
      {
        cancelToken.ThrowIfCancellationRequested();
        if (kv.Value.Count != 2) continue;
        double a0 = Vector3d.VectorAngle(faces[kv.Value[0]].normal, dir) - threshold;
        double a1 = Vector3d.VectorAngle(faces[kv.Value[1]].normal, dir) - threshold;
        if (a0 * a1 < 0) result.Add(new Silhouette(new LineCurve(kv.Key.Item1, kv.Key.Item2)));
      }
      return result.ToArray();
    }
    public static Silhouette[] ComputeDraftCurve(GeometryBase geometry, double draftAngle, Vector3d pullDirection, double tolerance, double angleToleranceRadians)
    {
      return ComputeDraftCurve(geometry, draftAngle, pullDirection, tolerance, angleToleranceRadians, CancellationToken.None);
    }
  }
}
