// Stand-in for the older host API's read-only 3D vector.
namespace RMA.OpenNURBS
{
  public interface IOn3dVector
  {
    double x { get; }
    double y { get; }
    double z { get; }
    double Length();
    bool IsZero();
    bool IsValid();
    double LengthSquared();
    int IsParallelTo(IOn3dVector other);
    bool IsTiny(double tinyTolerance);
  }
}
