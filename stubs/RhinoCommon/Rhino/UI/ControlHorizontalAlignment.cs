// Stand-in for the host's horizontal placement of a viewport user-interface object about its point.
namespace Rhino.UI
{
  public enum ControlHorizontalAlignment { Left, Center, Right }
}
