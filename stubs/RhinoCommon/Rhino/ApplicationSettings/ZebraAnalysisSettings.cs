// Stand-in for the host's Zebra analysis settings, kept for the session.
namespace Rhino.ApplicationSettings
{
  public static class ZebraAnalysisSettings
  {
    public static bool ShowIsoCurves { get; set; }
  }
}
