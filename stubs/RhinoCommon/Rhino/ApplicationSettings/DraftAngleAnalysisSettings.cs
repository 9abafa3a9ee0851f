// Stand-in for the host's DraftAngle analysis settings, kept for the session.
namespace Rhino.ApplicationSettings
{
  public static class DraftAngleAnalysisSettings
  {
    public static bool ShowIsoCurves { get; set; }
    /// <summary>The draft angles (degrees) the colour range spans.</summary>
    public static Rhino.Geometry.Interval AngleRange { get; set; } = new Rhino.Geometry.Interval(0.0, 5.0);
    /// <summary>The pull direction the draft angle is measured from.</summary>
    public static Rhino.Geometry.Vector3d UpDirection { get; set; } = Rhino.Geometry.Vector3d.ZAxis;
  }
}
