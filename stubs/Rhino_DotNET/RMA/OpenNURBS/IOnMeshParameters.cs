// Stand-in for the older host API's read-only meshing settings.
namespace RMA.OpenNURBS
{
  public interface IOnMeshParameters
  {
  }
}
