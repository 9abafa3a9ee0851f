// Stand-in for the host's own STL reader: ASCII or binary triangles into meshes.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Text;
using Rhino.Geometry;

namespace Rhino.FileIO
{
  static class StlReader
  {
    /// <summary>The file's triangles as one mesh (welded when asked), or its connected pieces; null when the file cannot be read.</summary>
    internal static Mesh[] Read(string filename, bool weld, bool splitDisjoint)
    {
      byte[] bytes;
      try { bytes = File.ReadAllBytes(filename); }
      catch (IOException) { return null; }
      catch (UnauthorizedAccessException) { return null; }

      var mesh = new Mesh();
      bool binary = bytes.Length >= 84 && 84L + 50L * BitConverter.ToUInt32(bytes, 80) == bytes.Length;
      if (binary)
      {
        uint count = BitConverter.ToUInt32(bytes, 80);
        for (int t = 0; t < count; t++)
        {
          int at = 84 + 50 * t + 12; // past the facet normal
          int first = mesh.Vertices.Count;
          for (int k = 0; k < 3; k++, at += 12)
            mesh.Vertices.Add(BitConverter.ToSingle(bytes, at), BitConverter.ToSingle(bytes, at + 4), BitConverter.ToSingle(bytes, at + 8));
          mesh.Faces.AddFace(first, first + 1, first + 2);
        }
      }
      else
      {
        var corners = new List<Point3d>();
        foreach (var raw in Encoding.ASCII.GetString(bytes).Split('\n'))
        {
          var words = raw.Trim().Split(new[] { ' ', '\t' }, StringSplitOptions.RemoveEmptyEntries);
          if (words.Length == 4 && words[0] == "vertex")
          {
            var ci = CultureInfo.InvariantCulture;
            if (!double.TryParse(words[1], NumberStyles.Float, ci, out double x) || !double.TryParse(words[2], NumberStyles.Float, ci, out double y) || !double.TryParse(words[3], NumberStyles.Float, ci, out double z))
              return null;
            corners.Add(new Point3d(x, y, z));
          }
          else if (words.Length > 0 && words[0] == "endloop")
          {
            if (corners.Count == 3)
            {
              int first = mesh.Vertices.Count;
              foreach (var c in corners) mesh.Vertices.Add(c);
              mesh.Faces.AddFace(first, first + 1, first + 2);
            }
            corners.Clear();
          }
        }
        if (mesh.Faces.Count == 0) return null;
      }
      if (weld) mesh.Weld(Math.PI);
      mesh.Normals.ComputeNormals();
      return splitDisjoint ? mesh.SplitDisjointPieces() : new[] { mesh };
    }
  }
}
