// Stand-in for the host's list of render primitives (meshes with materials) of an object.
using System;
using System.Collections.Generic;

namespace Rhino.Render
{
  public class RenderPrimitiveList : IDisposable
  {
    readonly List<(Geometry.Mesh mesh, RenderMaterial material)> m_items = new List<(Geometry.Mesh, RenderMaterial)>();
    public RenderPrimitiveList() { }
    public int Count => m_items.Count;
    public void Add(Geometry.Mesh mesh, RenderMaterial material) { if (mesh != null) m_items.Add(((Geometry.Mesh)mesh.Duplicate(), material)); }
    public void Add(IEnumerable<Geometry.Mesh> meshes, RenderMaterial material) { foreach (var m in meshes) Add(m, material); }
    public Geometry.Mesh[] ToMeshArray() { return m_items.ConvertAll(i => i.mesh).ToArray(); }
    public RenderMaterial Material(int index) { return m_items[index].material; }
    public void Clear() { m_items.Clear(); }
    /// <summary>
    /// This frees nothing here, while RhinoCommon's list releases its native data.
    /// </summary>
    public void Dispose() { }
  }
}
