// Stand-in for the host's soft transform settings, kept for the session.
namespace Rhino.ApplicationSettings
{
  public static class SoftTransformSettings
  {
    public static bool Enabled { get; set; }
    public static double Radius { get; set; } = 5.0;
    /// <summary>Falloff shape: 0 smooth, 1 linear, 2 sharp, 3 sphere.</summary>
    public static int Shape { get; set; }
    /// <summary>True to measure the radius along the surface rather than straight.</summary>
    public static bool MeasureDistanceAlong { get; set; }
    public static System.Drawing.Color FalloffColor { get; set; } = System.Drawing.Color.FromArgb(255, 128, 0);
    public static int CvCountU { get; set; } = 1;
    public static int CvCountV { get; set; } = 1;
    public static bool ShowConstraintWidgets { get; set; } = true;

    /// <summary>Puts every setting back to its default and tells the listeners of application settings.</summary>
    public static void RestoreDefaults()
    {
      Enabled = false; Radius = 5.0; Shape = 0; MeasureDistanceAlong = false;
      FalloffColor = System.Drawing.Color.FromArgb(255, 128, 0); CvCountU = 1; CvCountV = 1; ShowConstraintWidgets = true;
      RhinoApp.OnAppSettingsChanged();
    }
  }
}
