// Stand-in for the older host API's read-only surface.
namespace RMA.OpenNURBS
{
  public interface IOnSurface : IOnGeometry
  {
    OnSurface DuplicateSurface();
  }
}
