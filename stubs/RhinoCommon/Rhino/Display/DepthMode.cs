// Stand-in for the host's depth modes.
namespace Rhino.Display
{
  public enum DepthMode
  {
    Neutral = 0,
    AlwaysInFront = 1,
    AlwaysInBack = 2
  }
}
