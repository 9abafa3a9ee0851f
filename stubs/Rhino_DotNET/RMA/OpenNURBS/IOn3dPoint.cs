// Stand-in for the older host API's read-only 3D point.
namespace RMA.OpenNURBS
{
  public interface IOn3dPoint
  {
    double x { get; }
    double y { get; }
    double z { get; }
    bool IsValid();
    double DistanceTo(IOn3dPoint p);
  }
}
