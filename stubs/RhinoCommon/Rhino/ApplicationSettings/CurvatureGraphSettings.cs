// Stand-in for the host's Curvature graph settings, kept for the session.
namespace Rhino.ApplicationSettings
{
  public static class CurvatureGraphSettings
  {
    public static int HairDensity { get; set; } = 1;
    public static int HairScale { get; set; } = 100;
    public static int SampleDensity { get; set; } = 2;
    public static bool SrfUHair { get; set; } = true;
    public static bool SrfVHair { get; set; } = true;
    public static System.Drawing.Color CurveHairColor { get; set; } = System.Drawing.Color.FromArgb(255, 0, 255);
    public static System.Drawing.Color SurfaceUHairColor { get; set; } = System.Drawing.Color.FromArgb(255, 0, 0);
    public static System.Drawing.Color SurfaceVHairColor { get; set; } = System.Drawing.Color.FromArgb(0, 0, 255);
  }
}
