// Stand-in for the settings (tolerances and units) of a model file held in memory.
namespace Rhino.FileIO
{
  public class File3dmSettings
  {
    public double ModelAbsoluteTolerance { get; set; } = 0.001;
    public double ModelAngleToleranceRadians { get; set; } = System.Math.PI / 180.0;
    public UnitSystem ModelUnitSystem { get; set; } = UnitSystem.Millimeters;
  }
}
