// Stand-in for the host's settings of a brep-to-brep deviation measurement.
namespace Rhino.Geometry
{
  public class BrepDeviationOptions
  {
    /// <summary>Also measure from the second brep to the first.</summary>
    public bool BothDirections { get; set; } = true;
    /// <summary>The number of points sampled over the faces of the measured brep.</summary>
    public int SampleCount { get; set; } = 2000;
    /// <summary>Keep every sample, not only the largest.</summary>
    public bool KeepSamples { get; set; }
    /// <summary>Build a mesh of the measured brep with one deviation per vertex.</summary>
    public bool SampleMesh { get; set; }
  }
}
