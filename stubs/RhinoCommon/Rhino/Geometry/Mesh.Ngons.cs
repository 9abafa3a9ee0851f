// Stand-in for the host's mesh n-gons: polygons made of several faces, kept with the mesh.
using System.Collections.Generic;

namespace Rhino.Geometry
{
  public partial class Mesh
  {
    internal List<MeshNgon> m_ngons = new List<MeshNgon>();
    public Collections.MeshNgonList Ngons => new Collections.MeshNgonList(this);
    void RemapNgonVertices(System.Func<int, int> map) { for (int i = 0; i < m_ngons.Count; i++) m_ngons[i] = m_ngons[i].Remapped(map); }
  }
}
