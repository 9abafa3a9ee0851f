// Stand-in for the host's cage morph: points move by their mean value weights on a triangle cage.
using System;

namespace Rhino.Geometry.Morphs
{
  public class MeshCageMorph : SpaceMorph
  {
    readonly Mesh m_reference;
    readonly Point3d[] m_target;

    public MeshCageMorph(Mesh referenceMesh, Mesh targetMesh)
    {
      m_reference = referenceMesh.DuplicateMesh();
      m_reference.Faces.ConvertQuadsToTriangles();
      m_target = targetMesh.Vertices.ToPoint3dArray();
    }

    public override Point3d MorphPoint(Point3d point)
    {
      var weights = Weights(m_reference, point);
      var result = Point3d.Origin;
      for (int j = 0; j < m_target.Length && j < weights.Length; j++)
        result += m_target[j] * weights[j];
      return result;
    }

    public bool PerformGeometryMorph(GeometryBase geometry) => Morph(geometry);

    /// <summary>
    /// The mean value weights of a point on the vertices of a triangle cage (a point on a face
    /// takes its barycentric weights on that face).
    /// </summary>
    internal static double[] Weights(Mesh cage, Point3d point)
    {
      const double tol = 1e-6;
      var verts = cage.Vertices.ToPoint3dArray();
      var weights = new double[verts.Length];
      double sum = 0.0;
      for (int f = 0; f < cage.Faces.Count; f++)
      {
        var face = cage.Faces[f];
        var pts = new[] { verts[face.A], verts[face.B], verts[face.C] };
        var plane = new Plane(pts[0], pts[1], pts[2]);
        if (Math.Abs(plane.DistanceTo(point)) < tol)
        {
          Vector3d v0 = pts[1] - pts[0], v1 = pts[2] - pts[0], v2 = point - pts[0];
          double d00 = v0 * v0, d01 = v0 * v1, d11 = v1 * v1, d20 = v2 * v0, d21 = v2 * v1;
          double denom = d00 * d11 - d01 * d01;
          double fv = (d11 * d20 - d01 * d21) / denom;
          double fw = (d00 * d21 - d01 * d20) / denom;
          double fu = 1.0 - fv - fw;
          if (fu >= 0 && fv >= 0 && fw >= 0)
          {
            Array.Clear(weights, 0, weights.Length);
            weights[face.A] = fu; weights[face.B] = fv; weights[face.C] = fw;
            return weights;
          }
          continue;
        }
        var d = new Vector3d[3];
        var n = new Vector3d[3];
        var normalSum = Vector3d.Zero;
        bool exclude = false;
        for (int k = 0; k < 3; k++)
          d[k] = pts[k] - point;
        for (int k = 0; k < 3; k++)
        {
          n[k] = Vector3d.CrossProduct(d[k], pts[(k + 1) % 3] - pts[k]);
          if (n[k].IsTiny(tol)) exclude = true;
          n[k].Unitize();
          normalSum += 0.5 * Vector3d.VectorAngle(d[k], d[(k + 1) % 3]) * n[k];
        }
        if (exclude)
          continue;
        for (int k = 0; k < 3; k++)
        {
          double w = n[k] * normalSum / (n[k] * d[(k + 2) % 3]);
          weights[face[(k + 2) % 3]] += w;
          sum += w;
        }
      }
      for (int j = 0; j < weights.Length; j++)
        weights[j] /= sum;
      return weights;
    }
  }
}
