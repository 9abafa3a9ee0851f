// Stand-in for the host's smart-track settings state: a copy of the settings that can be changed and applied.
using System.Drawing;

namespace Rhino.ApplicationSettings
{
  public class SmartTrackSettingsState
  {
    internal SmartTrackSettingsState() { }
    public bool UseSmartTrack { get; set; }
    public Color GuideColor { get; set; }
  }
}
