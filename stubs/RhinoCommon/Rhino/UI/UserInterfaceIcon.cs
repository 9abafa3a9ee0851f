// Stand-in for the host's viewport icon object: its picture is an SVG document.
namespace Rhino.UI
{
  public class UserInterfaceIcon : UserInterfaceObject
  {
    /// <summary>The SVG text of the icon.</summary>
    public string Svg { get; private set; }
    public void SetSvg(string svg) { Svg = svg; }
  }
}
