// Stand-in for the host's DraftAngle analysis settings, kept for the session.
namespace Rhino.ApplicationSettings
{
  public static class DraftAngleAnalysisSettings
  {
    public static bool ShowIsoCurves { get; set; }
  }
}
