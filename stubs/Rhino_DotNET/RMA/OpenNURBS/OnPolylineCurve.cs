// Stand-in for the older host API's polyline curve.
using System.Linq;
using Rhino.Geometry;

namespace RMA.OpenNURBS
{
  public class OnPolylineCurve : OnCurve
  {
    public OnPolylineCurve() : base(new PolylineCurve()) { }
    public OnPolylineCurve(IOn3dPointArray points) : base(new PolylineCurve(Enumerable.Range(0, points.Count()).Select(i => new Point3d(points[i].x, points[i].y, points[i].z)))) { }
  }
}
