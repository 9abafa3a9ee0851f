// Stand-in for the host's brep-to-brep deviation: points sampled over the faces and edges of one brep,
// each measured to its closest point on the other.
using System;
using System.Collections.Generic;
using System.Linq;

namespace Rhino.Geometry
{
  public partial class Brep
  {
    public static BrepDeviation ComputeDeviation(Brep brepA, Brep brepB, double tolerance, BrepDeviationOptions options)
    {
      if (brepA == null || brepB == null || brepA.m_faces.Count == 0 || brepB.m_faces.Count == 0)
        return null;
      options = options ?? new BrepDeviationOptions();
      var aToB = MeasureDeviation(brepA, brepB, options);
      var bToA = options.BothDirections ? MeasureDeviation(brepB, brepA, options) : null;
      return new BrepDeviation(aToB, bToA);
    }

    static BrepDeviationMeasure MeasureDeviation(Brep from, Brep to, BrepDeviationOptions options)
    {
      BrepDeviationSample Measure(Point3d p, ComponentIndex component)
      {
        var q = to.ClosestPoint(p);
        return new BrepDeviationSample(new Line(p, q.IsValid ? q : p), component, q.IsValid);
      }

      int count = Math.Max(1, options.SampleCount);
      double area = from.GetArea();
      var samples = new List<BrepDeviationSample>();
      for (int i = 0; i < from.m_faces.Count; i++)
      {
        var f = from.m_faces[i];
        var component = new ComponentIndex(ComponentIndexType.BrepFace, i);
        // The face is cut into a fan of triangles, each sampled on a barycentric grid sized by its share of the area.
        for (int k = 1; k + 1 < f.Count; k++)
        {
          Point3d a = f[0], b = f[k], c = f[k + 1];
          double share = area > 0 ? Vector3d.CrossProduct(b - a, c - a).Length / 2 / area : 1.0 / from.m_faces.Count;
          int n = Math.Max(1, (int)Math.Ceiling((Math.Sqrt(8 * count * share + 1) - 1) / 2));
          for (int u = 0; u < n; u++)
            for (int v = 0; u + v < n; v++)
            {
              double s = (u + 1.0 / 3) / n, t = (v + 1.0 / 3) / n;
              samples.Add(Measure(a + s * (b - a) + t * (c - a), component));
            }
        }
      }
      var edges = from.EdgeLines().ToList();
      double length = edges.Sum(e => e.Length);
      for (int i = 0; i < edges.Count; i++)
      {
        var component = new ComponentIndex(ComponentIndexType.BrepEdge, i);
        int n = Math.Max(2, (int)Math.Ceiling(count / 10.0 * (length > 0 ? edges[i].Length / length : 1.0 / edges.Count)));
        for (int k = 0; k <= n; k++)
          samples.Add(Measure(edges[i].PointAt((double)k / n), component));
      }

      var maximum = samples.Where(s => s.HasCounterpart).OrderByDescending(s => s.Deviation).FirstOrDefault()
        ?? new BrepDeviationSample(Line.Unset, ComponentIndex.Unset, false);

      Mesh mesh = null;
      var vertexDeviations = new List<double>();
      if (options.SampleMesh)
      {
        mesh = new Mesh();
        foreach (var f in from.m_faces)
        {
          int first = mesh.Vertices.Count;
          foreach (var p in f)
          {
            mesh.Vertices.Add(p);
            vertexDeviations.Add(Measure(p, ComponentIndex.Unset).Deviation);
          }
          for (int k = 1; k + 1 < f.Count; k++)
            mesh.Faces.AddFace(first, first + k, first + k + 1);
        }
      }

      return new BrepDeviationMeasure(options.KeepSamples ? samples : new List<BrepDeviationSample>(), maximum, mesh, vertexDeviations);
    }
  }
}
