// Stand-in for the host print dialog's paper size: name, width and height in its units.
namespace Rhino.UI.Forms.ViewModels
{
  public class RcPageSize
  {
    public string Name { get; set; }
    public double Width { get; set; }
    public double Height { get; set; }
    public UnitSystem Units { get; set; } = UnitSystem.Millimeters;
    /// <summary>The entry that takes a custom width and height.</summary>
    public bool IsCustomDimensionInput { get; set; }
    public double WidthMm => Width * RhinoMath.UnitScale(Units, UnitSystem.Millimeters);
    public double HeightMm => Height * RhinoMath.UnitScale(Units, UnitSystem.Millimeters);
  }
}
