// Stand-in for the older host API's read-only curve.
namespace RMA.OpenNURBS
{
  public interface IOnCurve : IOnGeometry
  {
    OnInterval Domain();
    On3dPoint PointAt(double t);
    On3dPoint PointAtStart();
    On3dPoint PointAtEnd();
    bool IsClosed();
    bool GetClosestPoint(IOn3dPoint point, ref double t);
    OnCurve DuplicateCurve();
  }
}
