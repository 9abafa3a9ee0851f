// Stand-in for the host's preview display modes (block previews and the like).
namespace Rhino.Display
{
  public enum DisplayMode
  {
    Wireframe = 0,
    Shaded = 1,
    RenderPreview = 2
  }
}
