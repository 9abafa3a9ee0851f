// Stand-in for the older host API's read-only colour.
namespace RMA.OpenNURBS
{
  public interface IOnColor
  {
    int Red { get; }
    int Green { get; }
    int Blue { get; }
    int Alpha { get; }
  }
}
