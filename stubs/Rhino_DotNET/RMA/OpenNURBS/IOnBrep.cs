// Stand-in for the older host API's read-only brep.
namespace RMA.OpenNURBS
{
  public interface IOnBrep : IOnGeometry
  {
    OnBrep Duplicate();
  }
}
