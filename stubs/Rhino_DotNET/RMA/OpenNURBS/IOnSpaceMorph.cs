// Stand-in for the older host API's space morph.
namespace RMA.OpenNURBS
{
  public interface IOnSpaceMorph
  {
    On3dPoint MorphPoint(IOn3dPoint point);
  }
}
