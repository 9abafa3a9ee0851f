// Stand-in for the host's construction plane settings.
namespace Rhino.DocObjects
{
  public class ConstructionPlane
  {
    public ConstructionPlane() { Plane = Geometry.Plane.WorldXY; GridSpacing = 1.0; GridLineCount = 70; ThickLineFrequency = 5; Name = string.Empty; }
    public Geometry.Plane Plane { get; set; }
    public double GridSpacing { get; set; }
    public double SnapSpacing { get; set; } = 1.0;
    public int GridLineCount { get; set; }
    public int ThickLineFrequency { get; set; }
    public bool DepthBuffered { get; set; } = true;
    public string Name { get; set; }
  }
}
