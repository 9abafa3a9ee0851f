// Stand-in for the host's mesh surface data and cached texture coordinates: surface parameters kept per vertex,
// and texture coordinates evaluated per material texture through the object's mapping on the texture's channel.
using System;
using System.Collections.Generic;
using System.Linq;

namespace Rhino.Geometry
{
  public partial class Mesh
  {
    internal List<Point2d> m_surface_parameters = new List<Point2d>();
    [NonSerialized] Dictionary<Guid, Render.CachedTextureCoordinates> m_cached_tcs;

    /// <summary>Drops the surface parameters (the texture coordinates stay).</summary>
    public void ClearSurfaceData() { m_surface_parameters.Clear(); }

    /// <summary>Makes the texture coordinates the vertices' surface parameters; false when there is not one per vertex.</summary>
    public bool SetSurfaceParametersFromTextureCoordinates()
    {
      if (m_tcs.Count == 0 || m_tcs.Count != m_vertices.Count) return false;
      m_surface_parameters = m_tcs.Select(t => new Point2d(t.X, t.Y)).ToList();
      return true;
    }

    Vector3d VertexNormal(int i) { return m_normals.Count == m_vertices.Count ? new Vector3d(m_normals[i].X, m_normals[i].Y, m_normals[i].Z) : Vector3d.ZAxis; }

    /// <summary>The texture mapping a texture of the object reads: the object's mapping on the texture's channel, or
    /// null for the mesh's own surface parameters.</summary>
    static Render.TextureMapping MappingFor(DocObjects.RhinoObject rhinoObject, DocObjects.Texture texture)
    {
      return texture == null || rhinoObject == null ? null : rhinoObject.GetTextureMapping(texture.MappingChannelId);
    }

    /// <summary>Sets the texture coordinates from the mapping, evaluated as if the mesh were transformed by the transform
    /// (the mesh itself is not changed); lazy or not, they are evaluated at once. The mesh's own surface parameters
    /// serve a surface parameter mapping.</summary>
    public bool SetTextureCoordinates(Render.TextureMapping tm, Transform xf, bool lazy)
    {
      if (tm == null) return false;
      if (tm.MappingType == Render.TextureMappingType.SurfaceParameters)
      {
        if (m_surface_parameters.Count != m_vertices.Count) return false;
        m_tcs = m_surface_parameters.Select(p => new Point2f((float)p.X, (float)p.Y)).ToList();
        return true;
      }
      if (m_normals.Count != m_vertices.Count && m_faces.Count > 0) Normals.ComputeNormals();
      var tcs = new List<Point2f>(m_vertices.Count);
      for (int i = 0; i < m_vertices.Count; i++)
      {
        var n = VertexNormal(i);
        n.Transform(xf);
        if (tm.Evaluate(xf * m_vertices[i], n, out var t) == 0) return false;
        tcs.Add(new Point2f((float)t.X, (float)t.Y));
      }
      m_tcs = tcs;
      return true;
    }

    /// <summary>Evaluates and keeps the texture coordinates for each texture of the material.</summary>
    public void SetCachedTextureCoordinatesFromMaterial(DocObjects.RhinoObject rhinoObject, DocObjects.Material material)
    {
      if (material == null) return;
      if (m_cached_tcs == null) m_cached_tcs = new Dictionary<Guid, Render.CachedTextureCoordinates>();
      // Normals for the box mapping's sides: the mesh's own, or computed on a copy (the mesh is left as it is).
      var normals = this;
      if (m_normals.Count != m_vertices.Count && m_faces.Count > 0) { normals = DuplicateMesh(); normals.Normals.ComputeNormals(); }
      foreach (var texture in material.GetTextures())
      {
        var mapping = MappingFor(rhinoObject, texture);
        Point3d[] points;
        if (mapping == null || mapping.MappingType == Render.TextureMappingType.SurfaceParameters)
        {
          if (m_tcs.Count != m_vertices.Count) continue;
          points = m_tcs.Select(t => new Point3d(t.X, t.Y, 0)).ToArray();
        }
        else
        {
          points = new Point3d[m_vertices.Count];
          bool ok = true;
          for (int i = 0; i < points.Length && ok; i++) ok = mapping.Evaluate(m_vertices[i], normals.VertexNormal(i), out points[i]) != 0;
          if (!ok) continue;
        }
        var id = mapping == null || mapping.MappingType == Render.TextureMappingType.SurfaceParameters ? Guid.Empty : mapping.Id;
        m_cached_tcs[id] = new Render.CachedTextureCoordinates(id, points);
      }
    }

    /// <summary>The coordinates kept for the texture's mapping; null when none were made.</summary>
    public Render.CachedTextureCoordinates GetCachedTextureCoordinates(DocObjects.RhinoObject rhinoObject, DocObjects.Texture texture)
    {
      if (m_cached_tcs == null || texture == null) return null;
      var mapping = MappingFor(rhinoObject, texture);
      var id = mapping == null || mapping.MappingType == Render.TextureMappingType.SurfaceParameters ? Guid.Empty : mapping.Id;
      return m_cached_tcs.TryGetValue(id, out var c) ? c : null;
    }
  }
}
