// Stand-in for the host's quad and triangle sphere meshes: a cube or an icosahedron, subdivided and
// pushed onto the sphere.
using System;
using System.Collections.Generic;

namespace Rhino.Geometry
{
  public partial class Mesh
  {
    /// <summary>
    /// A closed quad mesh on the sphere: the six faces of a cube, each split in four
    /// <paramref name="subdivisions"/> times (0 leaves the cube), with the vertices pushed out onto
    /// the sphere. Null for an invalid sphere or a negative level.
    /// </summary>
    public static Mesh CreateQuadSphere(Sphere sphere, int subdivisions)
    {
      if (!sphere.IsValid || subdivisions < 0) return null;
      int n = 1 << Math.Min(subdivisions, 9);
      var m = new Mesh();
      var index = new Dictionary<(int, int, int), int>();
      int Vertex(int x, int y, int z)
      {
        if (index.TryGetValue((x, y, z), out int k)) return k;
        var d = new Vector3d(2.0 * x / n - 1, 2.0 * y / n - 1, 2.0 * z / n - 1);
        d.Unitize();
        m.m_vertices.Add(sphere.EquatorialPlane.PointAt(d.X * sphere.Radius, d.Y * sphere.Radius, d.Z * sphere.Radius));
        return index[(x, y, z)] = m.m_vertices.Count - 1;
      }
      // Each cube face as (fixed axis, side), walked so that the quads face outwards.
      for (int axis = 0; axis < 3; axis++)
        for (int side = 0; side <= 1; side++)
          for (int i = 0; i < n; i++)
            for (int j = 0; j < n; j++)
            {
              (int, int, int) P(int a, int b)
              {
                int c = side * n;
                return axis == 0 ? (c, a, b) : axis == 1 ? (b, c, a) : (a, b, c);
              }
              var q = new[] { P(i, j), P(i + 1, j), P(i + 1, j + 1), P(i, j + 1) };
              if (side == 0) Array.Reverse(q);
              m.Faces.AddFace(Vertex(q[0].Item1, q[0].Item2, q[0].Item3), Vertex(q[1].Item1, q[1].Item2, q[1].Item3), Vertex(q[2].Item1, q[2].Item2, q[2].Item3), Vertex(q[3].Item1, q[3].Item2, q[3].Item3));
            }
      m.Normals.ComputeNormals();
      return m;
    }

    /// <summary>
    /// A closed triangle mesh on the sphere: an icosahedron whose triangles are split in four
    /// <paramref name="subdivisions"/> times (0 leaves the icosahedron), the new vertices pushed out
    /// onto the sphere. Null for an invalid sphere or a negative level.
    /// </summary>
    public static Mesh CreateIcoSphere(Sphere sphere, int subdivisions)
    {
      if (!sphere.IsValid || subdivisions < 0) return null;
      double t = (1 + Math.Sqrt(5)) / 2;
      var dirs = new List<Vector3d>
      {
        new Vector3d(-1, t, 0), new Vector3d(1, t, 0), new Vector3d(-1, -t, 0), new Vector3d(1, -t, 0),
        new Vector3d(0, -1, t), new Vector3d(0, 1, t), new Vector3d(0, -1, -t), new Vector3d(0, 1, -t),
        new Vector3d(t, 0, -1), new Vector3d(t, 0, 1), new Vector3d(-t, 0, -1), new Vector3d(-t, 0, 1),
      };
      for (int i = 0; i < dirs.Count; i++) { var d = dirs[i]; d.Unitize(); dirs[i] = d; }
      var tris = new List<int[]>
      {
        new[]{0,11,5}, new[]{0,5,1}, new[]{0,1,7}, new[]{0,7,10}, new[]{0,10,11},
        new[]{1,5,9}, new[]{5,11,4}, new[]{11,10,2}, new[]{10,7,6}, new[]{7,1,8},
        new[]{3,9,4}, new[]{3,4,2}, new[]{3,2,6}, new[]{3,6,8}, new[]{3,8,9},
        new[]{4,9,5}, new[]{2,4,11}, new[]{6,2,10}, new[]{8,6,7}, new[]{9,8,1},
      };
      for (int level = 0; level < Math.Min(subdivisions, 8); level++)
      {
        var mid = new Dictionary<(int, int), int>();
        int Mid(int a, int b)
        {
          var key = a < b ? (a, b) : (b, a);
          if (mid.TryGetValue(key, out int k)) return k;
          var d = dirs[a] + dirs[b]; d.Unitize();
          dirs.Add(d);
          return mid[key] = dirs.Count - 1;
        }
        var next = new List<int[]>();
        foreach (var f in tris)
        {
          int ab = Mid(f[0], f[1]), bc = Mid(f[1], f[2]), ca = Mid(f[2], f[0]);
          next.Add(new[] { f[0], ab, ca }); next.Add(new[] { f[1], bc, ab }); next.Add(new[] { f[2], ca, bc }); next.Add(new[] { ab, bc, ca });
        }
        tris = next;
      }
      var m = new Mesh();
      foreach (var d in dirs) m.m_vertices.Add(sphere.EquatorialPlane.PointAt(d.X * sphere.Radius, d.Y * sphere.Radius, d.Z * sphere.Radius));
      foreach (var f in tris) m.Faces.AddFace(f[0], f[1], f[2]);
      m.Normals.ComputeNormals();
      return m;
    }
  }
}
