// Stand-in for the older host API's read-only plane.
namespace RMA.OpenNURBS
{
  public interface IOnPlane
  {
    IOn3dPoint origin { get; }
    IOn3dVector xaxis { get; }
    IOn3dVector yaxis { get; }
    IOn3dVector zaxis { get; }
    On3dPoint PointAt(double s, double t);
    bool IsValid();
  }
}
