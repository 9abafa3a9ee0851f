// Stand-in for the older host API's root interface of its geometry library (named to find the library's assembly).
namespace RMA.OpenNURBS
{
  public interface IOn
  {
  }
}
