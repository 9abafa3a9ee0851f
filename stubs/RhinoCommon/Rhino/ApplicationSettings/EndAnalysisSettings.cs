// Stand-in for the host's End analysis settings, kept for the session.
namespace Rhino.ApplicationSettings
{
  public static class EndAnalysisSettings
  {
    public static bool OpenStarts { get; set; } = true;
    public static bool OpenEnds { get; set; } = true;
    public static bool ClosedSeams { get; set; } = true;
    public static bool PolycurveJoints { get; set; }
    public static System.Drawing.Color Color { get; set; } = System.Drawing.Color.FromArgb(255, 0, 0);
  }
}
