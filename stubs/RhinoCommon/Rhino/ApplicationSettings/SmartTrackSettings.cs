// Stand-in for the host's smart-track settings: whether smart track (and guides) are on, and the guide colour.
using System.Drawing;

namespace Rhino.ApplicationSettings
{
  public static class SmartTrackSettings
  {
    public static bool UseSmartTrack { get; set; }
    public static Color GuideColor { get; set; } = Color.FromArgb(0, 160, 255);
    public static SmartTrackSettingsState GetCurrentState() { return new SmartTrackSettingsState { UseSmartTrack = UseSmartTrack, GuideColor = GuideColor }; }
    public static void UpdateFromState(SmartTrackSettingsState state)
    {
      if (state == null) return;
      UseSmartTrack = state.UseSmartTrack;
      GuideColor = state.GuideColor;
    }
  }
}
