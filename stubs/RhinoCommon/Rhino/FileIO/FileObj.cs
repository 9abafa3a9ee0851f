// Stand-in for the host's OBJ writer: the document's meshes (surfaces and breps meshed) as Wavefront OBJ text.
using System.Globalization;
using System.IO;
using System.Text;
using Rhino.PlugIns;

namespace Rhino.FileIO
{
  public static class FileObj
  {
    public static WriteFileResult Write(string filename, RhinoDoc doc, FileObjWriteOptions options)
    {
      if (string.IsNullOrEmpty(filename) || doc == null) return WriteFileResult.Failure;
      return Write(filename, DocumentMeshes.Collect(doc, null), options);
    }
    /// <summary>Writes the meshes themselves (no object or layer names).</summary>
    public static WriteFileResult Write(string filename, Geometry.Mesh[] meshes, FileObjWriteOptions options)
    {
      if (string.IsNullOrEmpty(filename) || meshes == null) return WriteFileResult.Failure;
      var list = new System.Collections.Generic.List<(Geometry.Mesh, string, string)>();
      foreach (var m in meshes) if (m != null) list.Add((m, null, null));
      return Write(filename, list, options);
    }
    static WriteFileResult Write(string filename, System.Collections.Generic.List<(Geometry.Mesh Mesh, string Name, string Layer)> items, FileObjWriteOptions options)
    {
      options = options ?? new FileObjWriteOptions();
      // With Z mapped to Y, the model's (x, y, z) is written as (x, z, -y).
      System.Func<double, double, double, (double, double, double)> axes = (x, y, z) => options.MapZtoY ? (x, z, -y) : (x, y, z);
      string eol = options.EolType == FileObjWriteOptions.AsciiEol.Lf ? "\n" : options.EolType == FileObjWriteOptions.AsciiEol.Cr ? "\r" : "\r\n";
      var ci = CultureInfo.InvariantCulture;

      var text = new StringBuilder();
      // Only mesh text is written here, with no material library file and no mtllib or usemtl
      // lines, unlike the host's OBJ exporter, which can write the materials to an .mtl file
      // beside the OBJ.
      text.Append("# OBJ written by the host stand-in").Append(eol);
      int vertexBase = 1, uvBase = 1, normalBase = 1;
      foreach (var (mesh, name, layer) in items)
      {
        if (options.ExportGroupNameLayerNames == FileObjWriteOptions.ObjGroupNames.LayerAsGroup && !string.IsNullOrEmpty(layer))
          text.Append("g ").Append(layer).Append(eol);
        if (options.ExportObjectNames != FileObjWriteOptions.ObjObjectNames.NoObjectNames && !string.IsNullOrEmpty(name))
          text.Append(options.ExportObjectNames == FileObjWriteOptions.ObjObjectNames.ObjectAsGroup ? "g " : "o ").Append(name).Append(eol);

        for (int i = 0; i < mesh.Vertices.Count; i++)
        {
          var v = axes(mesh.Vertices[i].X, mesh.Vertices[i].Y, mesh.Vertices[i].Z);
          text.Append(string.Format(ci, "v {0} {1} {2}", v.Item1, v.Item2, v.Item3)).Append(eol);
        }
        bool uvs = options.ExportVcs && mesh.TextureCoordinates.Count == mesh.Vertices.Count;
        if (uvs)
          for (int i = 0; i < mesh.TextureCoordinates.Count; i++)
          {
            var t = mesh.TextureCoordinates[i];
            text.Append(string.Format(ci, "vt {0} {1}", t.X, t.Y)).Append(eol);
          }
        bool normals = mesh.Normals.Count == mesh.Vertices.Count;
        if (normals)
          for (int i = 0; i < mesh.Normals.Count; i++)
          {
            var n = axes(mesh.Normals[i].X, mesh.Normals[i].Y, mesh.Normals[i].Z);
            text.Append(string.Format(ci, "vn {0} {1} {2}", n.Item1, n.Item2, n.Item3)).Append(eol);
          }

        for (int f = 0; f < mesh.Faces.Count; f++)
        {
          var face = mesh.Faces[f];
          text.Append('f');
          foreach (var index in face.IsQuad ? new[] { face.A, face.B, face.C, face.D } : new[] { face.A, face.B, face.C })
          {
            text.Append(' ').Append(vertexBase + index);
            if (uvs || normals) text.Append('/').Append(uvs ? (uvBase + index).ToString(ci) : "");
            if (normals) text.Append('/').Append(normalBase + index);
          }
          text.Append(eol);
        }

        vertexBase += mesh.Vertices.Count;
        if (uvs) uvBase += mesh.TextureCoordinates.Count;
        if (normals) normalBase += mesh.Normals.Count;
      }

      try { File.WriteAllText(filename, text.ToString()); }
      catch (IOException) { return WriteFileResult.Failure; }
      catch (System.UnauthorizedAccessException) { return WriteFileResult.Failure; }
      return WriteFileResult.Success;
    }
  }
}
