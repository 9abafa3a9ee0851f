// Stand-in for the host's widget (gumball and axis) colours.
namespace Rhino.ApplicationSettings
{
  public enum WidgetColor
  {
    UAxisColor = 0,
    VAxisColor = 1,
    WAxisColor = 2
  }
}
