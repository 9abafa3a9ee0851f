// Stand-in for the host's texture coordinates of a mesh cached for one texture mapping: one per vertex.
using System;
using System.Collections.Generic;
using Rhino.Geometry;

namespace Rhino.Render
{
  public class CachedTextureCoordinates
  {
    readonly Point3d[] m_points;
    internal CachedTextureCoordinates(Guid mappingId, Point3d[] points) { MappingId = mappingId; m_points = points; }
    /// <summary>The id of the mapping the coordinates were made with (empty: the mesh's own surface parameters).</summary>
    public Guid MappingId { get; }
    public int Count => m_points.Length;
    /// <summary>Coordinates are kept as (u, v, w).</summary>
    public int Dim => 3;
    public bool IsReadOnly => true;
    public Point3d this[int index] => m_points[index];
    public bool TryGetAt(int index, out double u, out double v, out double w)
    {
      u = v = w = RhinoMath.UnsetValue;
      if (index < 0 || index >= m_points.Length) return false;
      u = m_points[index].X; v = m_points[index].Y; w = m_points[index].Z;
      return true;
    }
    public IEnumerable<Point3d> Points => m_points;
  }
}
