// Stand-in for the older host API's read-only geometry.
namespace RMA.OpenNURBS
{
  public interface IOnGeometry
  {
    bool IsValid();
    OnBoundingBox BoundingBox();
    OnGeometry DuplicateGeometry();
    OnGeometry DuplicateOnObject();
  }
}
