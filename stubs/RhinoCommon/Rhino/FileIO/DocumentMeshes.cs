// Stand-in helper: the meshes the host's mesh file writers write, one a visible object of the document.
using System.Collections.Generic;
using Rhino.DocObjects;
using Rhino.Geometry;

namespace Rhino.FileIO
{
  static class DocumentMeshes
  {
    /// <summary>
    /// The visible, not deleted objects that are meshes, or surfaces and breps (meshed with the
    /// parameters), with the object and the layer names.
    /// </summary>
    internal static List<(Mesh Mesh, string Name, string Layer)> Collect(RhinoDoc doc, MeshingParameters parameters)
    {
      var meshes = new List<(Mesh, string, string)>();
      if (doc == null) return meshes;
      foreach (var obj in doc.Objects)
      {
        if (obj == null || obj.IsDeleted || obj.IsHidden) continue;
        Mesh mesh = null;
        switch (obj.Geometry)
        {
          case Mesh m: mesh = m; break;
          case Brep b: mesh = Join(Mesh.CreateFromBrep(b, parameters)); break;
          case Surface s: mesh = Join(Mesh.CreateFromBrep(s.ToBrep(), parameters)); break;
        }
        if (mesh == null || mesh.Vertices.Count == 0 || mesh.Faces.Count == 0) continue;
        var layer = doc.Layers.FindIndex(obj.Attributes?.LayerIndex ?? -1)?.Name;
        meshes.Add((mesh, obj.Attributes?.Name, layer));
      }
      return meshes;
    }

    static Mesh Join(Mesh[] parts)
    {
      if (parts == null || parts.Length == 0) return null;
      var mesh = new Mesh();
      foreach (var part in parts) if (part != null) mesh.Append(part);
      return mesh;
    }
  }
}
