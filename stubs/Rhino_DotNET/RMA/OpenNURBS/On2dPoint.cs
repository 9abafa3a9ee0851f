// Stand-in for the older host API's 2D point.
namespace RMA.OpenNURBS
{
  public class On2dPoint
  {
    public On2dPoint() { }
    public On2dPoint(double x, double y) { this.x = x; this.y = y; }
    public double x { get; set; }
    public double y { get; set; }
    public void Set(double x, double y) { this.x = x; this.y = y; }
    public double DistanceTo(On2dPoint p) { double dx = p.x - x, dy = p.y - y; return System.Math.Sqrt(dx * dx + dy * dy); }
  }
}
