// Stand-in for the host's Properties panel page kinds.
namespace Rhino.UI
{
  public enum PropertyPageType
  {
    Custom = 0, Material = 1, Texture = 2, Light = 3, Layers = 4, ObjectProperties = 5, DisplayMode = 6, DetailView = 7, LayoutView = 8, ViewProperties = 9, ViewPort = 10,
    Dimension = 11, Leader = 12, Text = 13, Hatch = 14, Section = 15
  }
}
