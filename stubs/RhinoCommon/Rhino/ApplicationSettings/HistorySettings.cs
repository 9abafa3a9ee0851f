// Stand-in for the host's history settings.
namespace Rhino.ApplicationSettings
{
  public static class HistorySettings
  {
    /// <summary>Whether commands record history for their results (off by default).</summary>
    public static bool RecordingEnabled { get; set; }
    /// <summary>Whether results update when their inputs change (on by default).</summary>
    public static bool UpdateEnabled { get; set; } = true;
  }
}
