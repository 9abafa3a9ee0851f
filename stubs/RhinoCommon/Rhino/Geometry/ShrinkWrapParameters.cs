// Stand-in for the host's ShrinkWrap settings.
namespace Rhino.Geometry
{
  public class ShrinkWrapParameters
  {
    public double TargetEdgeLength { get; set; }
    public bool FillHolesInInputObjects { get; set; } = true;
    public double Offset { get; set; }
    public int SmoothingIterations { get; set; }
    public int PolygonOptimization { get; set; } = 10;
    public bool PreserveColors { get; set; }
    public bool InflateVerticesAndPoints { get; set; }

    /// <summary>Named values of <see cref="PolygonOptimization"/>.</summary>
    public static class PolygonOptimizationLevel
    {
      public const int Default = 10;
      public const int AggressiveOnPoints = 20;
    }
  }
}
