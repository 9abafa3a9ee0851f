// Stand-in for the host's PLY writer: the document's meshes (surfaces and breps meshed) as one polygon file.
using System.Globalization;
using System.IO;
using System.Text;
using Rhino.PlugIns;

namespace Rhino.FileIO
{
  public static class FilePly
  {
    public static WriteFileResult Write(string filename, RhinoDoc doc, FilePlyWriteOptions options)
    {
      if (string.IsNullOrEmpty(filename) || doc == null) return WriteFileResult.Failure;
      options = options ?? new FilePlyWriteOptions();
      var meshes = DocumentMeshes.Collect(doc, options.MeshingParameters);
      var all = new Geometry.Mesh();
      foreach (var (mesh, _, _) in meshes) all.Append(mesh);
      // Vertex colours are never written here, whatever ExportColors says, unlike the host's PLY
      // export, which writes them when that option is set.
      bool normals = options.ExportNormals && all.Normals.Count == all.Vertices.Count;
      string scalar = options.ExportDoubles ? "double" : "float";

      var header = new StringBuilder();
      header.Append("ply\n");
      header.Append(options.ExportASCII ? "format ascii 1.0\n" : "format binary_little_endian 1.0\n");
      header.Append("comment written by the host stand-in\n");
      header.Append("element vertex ").Append(all.Vertices.Count).Append('\n');
      header.Append("property ").Append(scalar).Append(" x\nproperty ").Append(scalar).Append(" y\nproperty ").Append(scalar).Append(" z\n");
      if (normals) header.Append("property ").Append(scalar).Append(" nx\nproperty ").Append(scalar).Append(" ny\nproperty ").Append(scalar).Append(" nz\n");
      header.Append("element face ").Append(all.Faces.Count).Append('\n');
      header.Append("property list uchar int vertex_indices\nend_header\n");

      try
      {
        using (var stream = File.Create(filename))
        {
          var bytes = Encoding.ASCII.GetBytes(header.ToString());
          stream.Write(bytes, 0, bytes.Length);
          if (options.ExportASCII)
          {
            var ci = CultureInfo.InvariantCulture;
            using (var writer = new StreamWriter(stream, Encoding.ASCII) { NewLine = "\n" })
            {
              for (int i = 0; i < all.Vertices.Count; i++)
              {
                var v = all.Vertices[i];
                writer.Write(string.Format(ci, "{0} {1} {2}", v.X, v.Y, v.Z));
                if (normals) { var n = all.Normals[i]; writer.Write(string.Format(ci, " {0} {1} {2}", n.X, n.Y, n.Z)); }
                writer.WriteLine();
              }
              for (int f = 0; f < all.Faces.Count; f++)
              {
                var face = all.Faces[f];
                writer.WriteLine(face.IsQuad ? string.Format(ci, "4 {0} {1} {2} {3}", face.A, face.B, face.C, face.D) : string.Format(ci, "3 {0} {1} {2}", face.A, face.B, face.C));
              }
            }
          }
          else
          {
            using (var writer = new BinaryWriter(stream))
            {
              void Scalar(double x) { if (options.ExportDoubles) writer.Write(x); else writer.Write((float)x); }
              for (int i = 0; i < all.Vertices.Count; i++)
              {
                var v = all.Vertices[i];
                Scalar(v.X); Scalar(v.Y); Scalar(v.Z);
                if (normals) { var n = all.Normals[i]; Scalar(n.X); Scalar(n.Y); Scalar(n.Z); }
              }
              for (int f = 0; f < all.Faces.Count; f++)
              {
                var face = all.Faces[f];
                var indices = face.IsQuad ? new[] { face.A, face.B, face.C, face.D } : new[] { face.A, face.B, face.C };
                writer.Write((byte)indices.Length);
                foreach (var index in indices) writer.Write(index);
              }
            }
          }
        }
      }
      catch (IOException) { return WriteFileResult.Failure; }
      catch (System.UnauthorizedAccessException) { return WriteFileResult.Failure; }
      return WriteFileResult.Success;
    }
  }
}
