// Stand-in for the host's view settings.
namespace Rhino.ApplicationSettings
{
  public static class ViewSettings
  {
    public static double ZoomScale { get; set; } = 2.0;
    public static double PanScreenFraction { get; set; } = 0.1;
    public static double RotateCircleIncrement { get; set; } = 24;
  }
}
