// Stand-in for the older host API's read-only application interface (named to find the host API's assembly).
namespace RMA.Rhino
{
  public interface IRhinoApp
  {
  }
}
