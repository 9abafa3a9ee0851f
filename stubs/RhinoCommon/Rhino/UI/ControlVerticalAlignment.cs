// Stand-in for the host's vertical placement of a viewport user-interface object about its point.
namespace Rhino.UI
{
  public enum ControlVerticalAlignment { Top, Center, Bottom, Middle = Center }
}
