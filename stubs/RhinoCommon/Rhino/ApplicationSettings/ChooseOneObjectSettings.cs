// Stand-in for the host's settings of the choose-one-object list, kept for the session.
namespace Rhino.ApplicationSettings
{
  public static class ChooseOneObjectSettings
  {
    public static System.Drawing.Color HighlightColor { get; set; } = System.Drawing.Color.Magenta;
  }
}
