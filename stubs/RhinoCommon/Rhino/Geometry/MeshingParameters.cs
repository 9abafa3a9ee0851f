// Stand-in for the host's meshing settings: plain values.
namespace Rhino.Geometry
{
  public class MeshingParameters
  {
    public MeshingParameters() { }
    public MeshingParameters(double density) { GridAmplification = density; }
    public MeshingParameters(double density, double minimumEdgeLength) { GridAmplification = density; MinimumEdgeLength = minimumEdgeLength; }
    public static MeshingParameters Default => new MeshingParameters();
    public static MeshingParameters FastRenderMesh => new MeshingParameters();
    public static MeshingParameters QualityRenderMesh => new MeshingParameters();
    public static MeshingParameters Minimal => new MeshingParameters();
    public static MeshingParameters DefaultAnalysisMesh => new MeshingParameters();
    public double GridAmplification { get; set; } = 1.0;
    public double MinimumEdgeLength { get; set; } = 0.0001;
    public double MaximumEdgeLength { get; set; }
    public double Tolerance { get; set; }
    public double RelativeTolerance { get; set; }
    public double GridAngle { get; set; }
    public double RefineAngle { get; set; }
    public int GridMinCount { get; set; }
    public int GridMaxCount { get; set; }
    public bool SimplePlanes { get; set; }
    public bool JaggedSeams { get; set; }
    public bool Refine { get; set; } = true;
    public bool ComputeCurvature { get; set; }
    public bool ClosedObjectPostProcess { get; set; }
    public bool DoublePrecision { get; set; }
  }
}
