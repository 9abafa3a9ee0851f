// Stand-in for the host's squish settings: topology, method, deformation limits and whether the 2-D to 3-D mapping is kept.
namespace Rhino.Geometry
{
  public class SquishParameters
  {
    /// <summary>True to keep the shape's vertices joined; false lets seams split where the flat faces do not meet.</summary>
    public bool PreserveTopology { get; set; } = true;
    public SquishFlatteningAlgorithm Algorithm { get; set; } = SquishFlatteningAlgorithm.AffineJacobian;
    /// <summary>True to keep the flat and the 3-D mesh after squishing (Squisher.Get2dMesh and Get3dMesh).</summary>
    public bool SaveMapping { get; set; }
    public SquishDeformation Deformation { get; private set; } = SquishDeformation.Free;
    public bool PreserveBoundary { get; private set; }
    public double BoundaryStretchConstant { get; private set; } = 1.0;
    public double BoundaryCompressConstant { get; private set; } = 1.0;
    public double InteriorStretchConstant { get; private set; } = 1.0;
    public double InteriorCompressConstant { get; private set; } = 1.0;

    /// <summary>Sets the deformation limit, whether the boundary keeps its lengths, and the custom weights.</summary>
    public void SetDeformation(SquishDeformation deformation, bool preserveBoundary, double boundaryStretchConstant, double boundaryCompressConstant, double interiorStretchConstant, double interiorCompressConstant)
    {
      Deformation = deformation;
      PreserveBoundary = preserveBoundary;
      BoundaryStretchConstant = boundaryStretchConstant;
      BoundaryCompressConstant = boundaryCompressConstant;
      InteriorStretchConstant = interiorStretchConstant;
      InteriorCompressConstant = interiorCompressConstant;
    }
  }
}
