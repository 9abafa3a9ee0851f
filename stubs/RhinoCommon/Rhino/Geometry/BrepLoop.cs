// Stand-in for a loop of a brep face: the polygon that bounds the face.
using System.Collections.Generic;
using System.Linq;

namespace Rhino.Geometry
{
  public class BrepLoop
  {
    readonly List<Point3d> m_points;
    internal BrepLoop(BrepFace face, List<Point3d> points, BrepLoopType type) { Face = face; m_points = points; LoopType = type; }
    public BrepFace Face { get; }
    public BrepLoopType LoopType { get; }
    public Curve To3dCurve() { return new PolylineCurve(m_points.Concat(new[] { m_points[0] })); }
  }
}
