// Stand-in for the older host API's read-only arc.
namespace RMA.OpenNURBS
{
  public interface IOnArc : IOnCircle
  {
    IOnInterval Domain();
    double AngleRadians();
    On3dPoint StartPoint();
    On3dPoint EndPoint();
  }
}
