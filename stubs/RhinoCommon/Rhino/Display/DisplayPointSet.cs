// Stand-in for the host's set of display points, drawn together (nothing is drawn here).
using System;
using System.Collections.Generic;
using System.Linq;

namespace Rhino.Display
{
  public class DisplayPointSet : IDisposable
  {
    readonly List<DisplayPoint> m_points;
    DisplayPointSet(IEnumerable<DisplayPoint> points) { m_points = points.ToList(); }
    public static DisplayPointSet Create(IEnumerable<DisplayPoint> points) { return points == null ? null : new DisplayPointSet(points); }
    public static DisplayPointSet Create(IEnumerable<Geometry.Point3d> points) { return points == null ? null : new DisplayPointSet(points.Select(p => new DisplayPoint(p))); }
    public int Count => m_points.Count;
    public void Dispose() { }
  }
}
