// Stand-in for the older host API's read-only material.
namespace RMA.OpenNURBS
{
  public interface IOnMaterial
  {
    bool IsValid();
  }
}
