// Stand-in for the older host API's arc curve.
using Rhino.Geometry;

namespace RMA.OpenNURBS
{
  public class OnArcCurve : OnCurve
  {
    public OnArcCurve() : base(new ArcCurve(new Circle(Plane.WorldXY, 1))) { }
    public OnArcCurve(IOnCircle circle) : base(new ArcCurve(new Circle(new OnPlane(circle.plane).ToPlane(), circle.radius))) { }
    /// <summary>The curve as an arc curve, or null when it is another kind.</summary>
    public static OnArcCurve Cast(IOnGeometry geometry) { return geometry as OnArcCurve; }
  }
}
