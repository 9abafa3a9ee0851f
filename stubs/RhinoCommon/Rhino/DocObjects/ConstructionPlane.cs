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
    public bool ShowGrid { get; set; } = true;
    public bool ShowAxes { get; set; } = true;
    public bool ShowZAxis { get; set; }
    public System.Drawing.Color ThinLineColor { get; set; } = System.Drawing.Color.FromArgb(150, 150, 150);
    public System.Drawing.Color ThickLineColor { get; set; } = System.Drawing.Color.FromArgb(110, 110, 110);
    public System.Drawing.Color GridXColor { get; set; } = System.Drawing.Color.FromArgb(150, 75, 75);
    public System.Drawing.Color GridYColor { get; set; } = System.Drawing.Color.FromArgb(75, 150, 75);
    public System.Drawing.Color GridZColor { get; set; } = System.Drawing.Color.FromArgb(75, 75, 150);
  }
}
