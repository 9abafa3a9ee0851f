// Stand-in for the host's mesh vertex colours.
using System.Collections;
using System.Collections.Generic;
using System.Drawing;

namespace Rhino.Geometry.Collections
{
  public class MeshVertexColorList : IEnumerable<Color>
  {
    readonly Mesh m_mesh;
    internal MeshVertexColorList(Mesh mesh) { m_mesh = mesh; }
    public int Count => m_mesh.m_colors.Count;
    public Color this[int index] { get { return m_mesh.m_colors[index]; } set { m_mesh.m_colors[index] = value; } }
    public int Add(Color color) { m_mesh.m_colors.Add(color); return Count - 1; }
    public int Add(int red, int green, int blue) { return Add(Color.FromArgb(red, green, blue)); }
    public void Clear() { m_mesh.m_colors.Clear(); }
    public bool SetColor(int index, Color color) { m_mesh.m_colors[index] = color; return true; }
    /// <summary>One colour per vertex; false when the counts differ.</summary>
    public bool SetColors(Color[] colors)
    {
      if (colors == null || colors.Length != m_mesh.Vertices.Count) return false;
      m_mesh.m_colors.Clear();
      m_mesh.m_colors.AddRange(colors);
      return true;
    }
    /// <summary>Gives every vertex the one colour.</summary>
    public bool CreateMonotoneMesh(Color baseColor)
    {
      m_mesh.m_colors.Clear();
      for (int i = 0; i < m_mesh.Vertices.Count; i++) m_mesh.m_colors.Add(baseColor);
      return true;
    }
    public IEnumerator<Color> GetEnumerator() { return m_mesh.m_colors.GetEnumerator(); }
    IEnumerator IEnumerable.GetEnumerator() { return GetEnumerator(); }
  }
}
