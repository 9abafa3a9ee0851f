// Stand-in for the older host API's read-only circle.
namespace RMA.OpenNURBS
{
  public interface IOnCircle
  {
    IOnPlane plane { get; }
    double radius { get; }
    On3dPoint Center();
    On3dPoint PointAt(double t);
  }
}
