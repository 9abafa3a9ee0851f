// Stand-in for the host's viewport icon object: its picture is an SVG document.
namespace Rhino.UI
{
  public class UserInterfaceIcon : UserInterfaceObject
  {
  }
}
