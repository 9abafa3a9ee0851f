// Stand-in for the older host API's read-only bounding box.
namespace RMA.OpenNURBS
{
  public interface IOnBoundingBox
  {
    IOn3dPoint Min();
    IOn3dPoint Max();
    bool IsValid();
    On3dPoint Center();
    On3dVector Diagonal();
  }
}
