// Stand-in for the host's list of sprite positions and colours drawn with one display bitmap.
using System.Collections.Generic;
using System.Drawing;
using Rhino.Geometry;

namespace Rhino.Display
{
  /// <summary>
  /// Only stores points and colours, draws nothing, and never reads MaximumCachedSortLists. Setting
  /// points without colours empties Colors.
  /// </summary>
  public class DisplayBitmapDrawList
  {
    readonly List<Point3d> m_points = new List<Point3d>();
    readonly List<Color> m_colors = new List<Color>();
    public int MaximumCachedSortLists { get; set; }
    public Point3d[] Points => m_points.ToArray();
    public Color[] Colors => m_colors.ToArray();
    public void SetPoints(IEnumerable<Point3d> points)
    {
      m_points.Clear(); m_points.AddRange(points);
      m_colors.Clear();
    }
    public void SetPoints(IEnumerable<Point3d> points, Color blendColor)
    {
      SetPoints(points);
      foreach (var _ in m_points) m_colors.Add(blendColor);
    }
    public void SetPoints(IEnumerable<Point3d> points, IEnumerable<Color> colors)
    {
      SetPoints(points);
      m_colors.AddRange(colors);
    }
    public BoundingBox BoundingBox => new BoundingBox(m_points);
  }
}
