// Stand-in for the host's status bar: keeps the progress meter and message pane state; nothing is shown.
namespace Rhino.UI
{
  public static class StatusBar
  {
    static int s_lower, s_upper, s_position;
    static bool s_visible;
    public static string MessagePane { get; private set; } = string.Empty;
    public static string ProgressLabel { get; private set; } = string.Empty;
    public static int ProgressPosition => s_position;
    public static bool ProgressVisible => s_visible;
    /// <summary>The point, distance and number panes, as last set.</summary>
    public static Geometry.Point3d PointPane { get; private set; }
    public static double DistancePane { get; private set; }
    public static double NumberPane { get; private set; }
    public static void SetPointPane(Geometry.Point3d point) { PointPane = point; }
    public static void SetDistancePane(double distance) { DistancePane = distance; }
    public static void SetNumberPane(double number) { NumberPane = number; }

    public static int ShowProgressMeter(int lowerLimit, int upperLimit, string label, bool embedLabel, bool showPercentComplete) { return ShowProgressMeter(0, lowerLimit, upperLimit, label, embedLabel, showPercentComplete); }
    /// <summary>
    /// The document serial number is ignored, so every document shares the one meter kept in these
    /// static fields, unlike the host, which keeps a meter for the given document.
    /// </summary>
    public static int ShowProgressMeter(uint docSerialNumber, int lowerLimit, int upperLimit, string label, bool embedLabel, bool showPercentComplete)
    {
      if (upperLimit <= lowerLimit) return 0;
      s_lower = lowerLimit; s_upper = upperLimit; s_position = lowerLimit; s_visible = true; ProgressLabel = label ?? string.Empty;
      return 1;
    }
    public static int UpdateProgressMeter(int position, bool absolute) { return UpdateProgressMeter(0u, position, absolute); }
    public static int UpdateProgressMeter(uint docSerialNumber, int position, bool absolute)
    {
      if (!s_visible) return 0;
      int p = absolute ? position : s_position + position;
      s_position = System.Math.Max(s_lower, System.Math.Min(s_upper, p));
      return s_position;
    }
    public static int UpdateProgressMeter(uint docSerialNumber, string label, int position, bool absolute) { ProgressLabel = label ?? string.Empty; return UpdateProgressMeter(docSerialNumber, position, absolute); }
    public static int UpdateProgressMeter(string label, int position, bool absolute) { ProgressLabel = label ?? string.Empty; return UpdateProgressMeter(0u, position, absolute); }
    public static void HideProgressMeter() { s_visible = false; }
    public static void HideProgressMeter(uint docSerialNumber) { s_visible = false; }
    public static void SetMessagePane(string message) { MessagePane = message ?? string.Empty; }
    public static void ClearMessagePane() { MessagePane = string.Empty; }
  }
}
