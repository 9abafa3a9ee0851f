// Stand-in for the older host API's read-only line.
namespace RMA.OpenNURBS
{
  public interface IOnLine
  {
    IOn3dPoint from { get; }
    IOn3dPoint to { get; }
    double Length();
    On3dPoint PointAt(double t);
    On3dVector Direction();
    OnBoundingBox BoundingBox();
  }
}
