// Stand-in for one point of the host's point cloud.
using System.Drawing;

namespace Rhino.Geometry
{
  public class PointCloudItem
  {
    readonly PointCloud m_parent;
    readonly int m_index;
    internal PointCloudItem(PointCloud parent, int index) { m_parent = parent; m_index = index; }
    public int Index => m_index;
    public Point3d Location { get { return m_parent.m_points[m_index]; } set { m_parent.m_points[m_index] = value; } }
    /// <summary>
    /// X, Y and Z can only be read in this stub, unlike RhinoCommon, where they can also be set; to
    /// move a point, set Location instead.
    /// </summary>
    public double X => Location.X;
    public double Y => Location.Y;
    public double Z => Location.Z;
    public Vector3d Normal { get { return m_parent.m_normals.Count > m_index ? m_parent.m_normals[m_index] : Vector3d.Zero; } set { m_parent.EnsureNormals(); m_parent.m_normals[m_index] = value; } }
    public Color Color { get { return m_parent.m_colors.Count > m_index ? m_parent.m_colors[m_index] : Color.Empty; } set { m_parent.EnsureColors(); m_parent.m_colors[m_index] = value; } }
    public bool Hidden { get { return m_parent.m_hidden.Count > m_index && m_parent.m_hidden[m_index]; } set { while (m_parent.m_hidden.Count < m_parent.Count) m_parent.m_hidden.Add(false); m_parent.m_hidden[m_index] = value; } }
    public double PointValue { get { return m_parent.m_values.Count > m_index ? m_parent.m_values[m_index] : 0; } set { while (m_parent.m_values.Count < m_parent.Count) m_parent.m_values.Add(0); m_parent.m_values[m_index] = value; } }
  }
}
