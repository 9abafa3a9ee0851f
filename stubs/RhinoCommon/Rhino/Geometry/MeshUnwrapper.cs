// Stand-in for the host's mesh unwrapper: each piece (faces sharing vertices) is laid flat on its own plane when
// it can be without folding over, else face by face (its vertices are split per face); the flat pieces are packed
// in rows into the unit square at one scale and give the meshes their texture coordinates.
using System;
using System.Collections.Generic;
using System.Linq;

namespace Rhino.Geometry
{
  public class MeshUnwrapper
  {
    readonly List<Mesh> m_meshes;

    public MeshUnwrapper(IEnumerable<Mesh> meshes) { m_meshes = meshes?.Where(m => m != null).ToList() ?? new List<Mesh>(); }

    class Island
    {
      public Mesh Mesh;
      public int[] Vertices;
      public Point2d[] Flat;
      public double MinX, MinY, Width, Height;
    }

    static Vector3d FaceNormal(Mesh mesh, MeshFace f)
    {
      var v = mesh.m_vertices;
      return f.IsQuad ? Vector3d.CrossProduct(v[f.C] - v[f.A], v[f.D] - v[f.B]) : Vector3d.CrossProduct(v[f.B] - v[f.A], v[f.C] - v[f.A]);
    }

    /// <summary>Groups the faces of the mesh by shared vertices; each group's faces and vertices.</summary>
    static List<int[]> Pieces(Mesh mesh)
    {
      var parent = Enumerable.Range(0, mesh.m_faces.Count).ToArray();
      int Find(int x) { while (parent[x] != x) x = parent[x] = parent[parent[x]]; return x; }
      var byVertex = new Dictionary<int, int>();
      for (int fi = 0; fi < mesh.m_faces.Count; fi++)
        foreach (var v in mesh.m_faces[fi].Indices())
          if (byVertex.TryGetValue(v, out int other)) parent[Find(fi)] = Find(other); else byVertex[v] = fi;
      return Enumerable.Range(0, mesh.m_faces.Count).GroupBy(Find).Select(g => g.ToArray()).ToList();
    }

    /// <summary>Gives every face of the piece vertices of its own.</summary>
    static void SplitFaces(Mesh mesh, int[] faces)
    {
      foreach (var fi in faces)
      {
        var f = mesh.m_faces[fi];
        int Copy(int i) { mesh.m_vertices.Add(mesh.m_vertices[i]); return mesh.m_vertices.Count - 1; }
        mesh.m_faces[fi] = f.IsQuad ? new MeshFace(Copy(f.A), Copy(f.B), Copy(f.C), Copy(f.D)) : new MeshFace(Copy(f.A), Copy(f.B), Copy(f.C));
      }
    }

    static Island Flatten(Mesh mesh, int[] faces, Vector3d normal)
    {
      var vertices = faces.SelectMany(fi => mesh.m_faces[fi].Indices()).Distinct().ToArray();
      var plane = new Plane(mesh.m_vertices[vertices[0]], normal);
      var flat = vertices.Select(i => { plane.ClosestParameter(mesh.m_vertices[i], out double s, out double t); return new Point2d(s, t); }).ToArray();
      var island = new Island { Mesh = mesh, Vertices = vertices, Flat = flat };
      island.MinX = flat.Min(p => p.X); island.MinY = flat.Min(p => p.Y);
      island.Width = flat.Max(p => p.X) - island.MinX; island.Height = flat.Max(p => p.Y) - island.MinY;
      return island;
    }

    /// <summary>Lays the meshes flat into texture coordinates; false when a mesh has no faces.</summary>
    public bool Unwrap(MeshUnwrapMethod method)
    {
      if (m_meshes.Count == 0 || m_meshes.Any(m => m.m_faces.Count == 0)) return false;
      var islands = new List<Island>();
      foreach (var mesh in m_meshes)
      {
        var flat = new List<Tuple<int[], Vector3d>>();
        foreach (var faces in Pieces(mesh))
        {
          var normals = faces.Select(fi => FaceNormal(mesh, mesh.m_faces[fi])).ToArray();
          var sum = Vector3d.Zero;
          foreach (var n in normals) sum += n;
          // A piece whose faces all face the same side of its mean plane lies flat on it without folding over.
          if (sum.Unitize() && normals.All(n => n * sum > 1e-9 * n.Length))
            flat.Add(Tuple.Create(faces, sum));
          else
          {
            SplitFaces(mesh, faces);
            foreach (var fi in faces)
            {
              var n = FaceNormal(mesh, mesh.m_faces[fi]);
              if (!n.Unitize()) return false;
              flat.Add(Tuple.Create(new[] { fi }, n));
            }
          }
        }
        // Compacting keeps the faces in order: the pieces' face indices still hold.
        mesh.Compact();
        foreach (var piece in flat) islands.Add(Flatten(mesh, piece.Item1, piece.Item2));
      }
      // Rows of islands, tallest first, about as wide as the square root of their total box area.
      double gap = islands.Max(i => Math.Max(i.Width, i.Height)) * 0.02;
      double rowWidth = Math.Sqrt(islands.Sum(i => (i.Width + gap) * (i.Height + gap)));
      double x = 0, y = 0, rowHeight = 0, totalWidth = 0;
      var offsets = new Dictionary<Island, Vector2d>();
      foreach (var island in islands.OrderByDescending(i => i.Height))
      {
        if (x > 0 && x + island.Width > rowWidth) { y += rowHeight + gap; x = 0; rowHeight = 0; }
        offsets[island] = new Vector2d(x - island.MinX, y - island.MinY);
        x += island.Width + gap;
        rowHeight = Math.Max(rowHeight, island.Height);
        totalWidth = Math.Max(totalWidth, x - gap);
      }
      double size = Math.Max(totalWidth, y + rowHeight);
      if (!(size > 0)) return false;
      foreach (var mesh in m_meshes)
      {
        mesh.m_tcs.Clear();
        for (int i = 0; i < mesh.m_vertices.Count; i++) mesh.m_tcs.Add(new Point2f(0, 0));
      }
      foreach (var island in islands)
      {
        var o = offsets[island];
        for (int k = 0; k < island.Vertices.Length; k++)
          island.Mesh.m_tcs[island.Vertices[k]] = new Point2f((island.Flat[k].X + o.X) / size, (island.Flat[k].Y + o.Y) / size);
      }
      return true;
    }
  }
}
