// Stand-in for the older host API's read-only point list.
namespace RMA.OpenNURBS
{
  public interface IOn3dPointArray
  {
    int Count();
    IOn3dPoint this[int index] { get; }
  }
}
