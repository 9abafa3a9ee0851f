// Stand-in for the host's own STL writer: the document's meshes (surfaces and breps meshed) as triangles, binary or ASCII.
using System.Globalization;
using System.IO;
using System.Text;
using Rhino.Geometry;

namespace Rhino.FileIO
{
  static class StlWriter
  {
    /// <summary>
    /// This writer takes only a binary flag and passes null meshing parameters, so the
    /// MeshingParameters and ExportOpenObjects of FileStlWriteOptions do not reach it, unlike the
    /// host's STL export, which meshes with the chosen parameters.
    /// </summary>
    internal static bool Write(string filename, RhinoDoc doc, bool binary)
    {
      if (string.IsNullOrEmpty(filename) || doc == null) return false;
      var triangles = new System.Collections.Generic.List<(Point3d, Point3d, Point3d)>();
      foreach (var (mesh, _, _) in DocumentMeshes.Collect(doc, null))
        for (int f = 0; f < mesh.Faces.Count; f++)
        {
          var face = mesh.Faces[f];
          triangles.Add((mesh.Vertices[face.A], mesh.Vertices[face.B], mesh.Vertices[face.C]));
          if (face.IsQuad) triangles.Add((mesh.Vertices[face.A], mesh.Vertices[face.C], mesh.Vertices[face.D]));
        }
      string solid = string.IsNullOrEmpty(doc.Name) ? "model" : doc.Name;
      try
      {
        if (binary)
        {
          using (var writer = new BinaryWriter(File.Create(filename)))
          {
            var header = new byte[80];
            var name = Encoding.ASCII.GetBytes(solid);
            System.Array.Copy(name, header, System.Math.Min(name.Length, header.Length));
            writer.Write(header);
            writer.Write((uint)triangles.Count);
            foreach (var (p, q, r) in triangles)
            {
              var n = Normal(p, q, r);
              foreach (var v in new[] { new Point3d(n.X, n.Y, n.Z), p, q, r }) { writer.Write((float)v.X); writer.Write((float)v.Y); writer.Write((float)v.Z); }
              writer.Write((ushort)0);
            }
          }
          return true;
        }
        var ci = CultureInfo.InvariantCulture;
        var text = new StringBuilder();
        text.Append("solid ").Append(solid).Append('\n');
        foreach (var (p, q, r) in triangles) Facet(text, ci, p, q, r);
        text.Append("endsolid ").Append(solid).Append('\n');
        File.WriteAllText(filename, text.ToString());
        return true;
      }
      catch (IOException) { return false; }
      catch (System.UnauthorizedAccessException) { return false; }
    }

    static Vector3d Normal(Point3d p, Point3d q, Point3d r)
    {
      var n = Vector3d.CrossProduct(q - p, r - p);
      n.Unitize();
      return n;
    }

    static void Facet(StringBuilder text, CultureInfo ci, Point3d p, Point3d q, Point3d r)
    {
      var n = Normal(p, q, r);
      text.Append(string.Format(ci, "  facet normal {0} {1} {2}\n    outer loop\n", n.X, n.Y, n.Z));
      foreach (var v in new[] { p, q, r }) text.Append(string.Format(ci, "      vertex {0} {1} {2}\n", v.X, v.Y, v.Z));
      text.Append("    endloop\n  endfacet\n");
    }
  }
}
