// Stand-in for the older host API's read-only polyline.
namespace RMA.OpenNURBS
{
  public interface IOnPolyline : IOn3dPointArray
  {
    double Length();
    bool IsClosed(double tolerance);
    int SegmentCount();
    On3dPoint PointAt(double t);
  }
}
