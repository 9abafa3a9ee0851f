// Stand-in for the host's Direction analysis settings, kept for the session.
namespace Rhino.ApplicationSettings
{
  public static class DirectionAnalysisSettings
  {
    public static bool Direction { get; set; } = true;
    public static bool U { get; set; }
    public static bool V { get; set; }
    public static System.Drawing.Color Color { get; set; } = System.Drawing.Color.FromArgb(0, 0, 0);
  }
}
