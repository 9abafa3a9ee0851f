// Stand-in for the host's Thickness analysis settings, kept for the session.
namespace Rhino.ApplicationSettings
{
  public static class ThicknessAnalysisSettings
  {
    public static Geometry.Interval DistanceRange { get; set; } = new Geometry.Interval(0, 1);
    public static bool ShowIsoCurves { get; set; }
  }
}
