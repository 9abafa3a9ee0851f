// Stand-in for the host's quad remeshing settings.
namespace Rhino.Geometry
{
  public class QuadRemeshParameters
  {
    /// <summary>The edge length the quads aim at.</summary>
    public double TargetEdgeLength { get; set; }
    /// <summary>How edges between the parts of a mesh array are kept (0 off, 1 smart, 2 strict).</summary>
    public int PreserveMeshArrayEdgesMode { get; set; }
  }
}
