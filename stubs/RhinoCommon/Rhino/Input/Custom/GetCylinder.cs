// Stand-in for the host's cylinder getter: base point, radius, then height (both ways with BothSidesOption).
using Rhino.Commands;
using Rhino.Geometry;

namespace Rhino.Input.Custom
{
  public class GetCylinder
  {
    public CylinderConstraint CylinderConstraint { get; set; } = CylinderConstraint.None;
    public double DefaultSize { get; set; } = 1.0;
    public bool InDiameterMode { get; set; }
    public bool Cap { get; set; } = true;
    public bool BothSidesOption { get; set; }
    public double Height { get; set; } = 1.0;
    public int VerticalDirectionMinimumCount { get; set; } = 1;
    public int AroundDirectionMinimumCount { get; set; } = 3;

    public Result GetMesh(ref int verticalFaceCount, ref int aroundFaceCount, ref int capStyle, out Cylinder cylinder)
    {
      cylinder = Cylinder.Unset;
      var rc = PrimitiveInput.GetPoint("Base of cylinder", ref verticalFaceCount, VerticalDirectionMinimumCount, ref aroundFaceCount, AroundDirectionMinimumCount, ref capStyle, true, out var basePoint);
      if (rc != Result.Success) return rc;
      rc = PrimitiveInput.GetSize(InDiameterMode ? "Diameter" : "Radius", InDiameterMode ? 2 * DefaultSize : DefaultSize, out double size);
      if (rc != Result.Success) return rc;
      double radius = InDiameterMode ? size / 2 : size;
      rc = PrimitiveInput.GetSize("End of cylinder", Height, out double height);
      if (rc != Result.Success) return rc;
      DefaultSize = radius; Height = height;
      cylinder = new Cylinder(new Circle(PrimitiveInput.VerticalPlane(basePoint), radius), height);
      // Setting BothSidesOption here makes the cylinder run both ways, from -height to height;
      // RhinoCommon only offers the user a BothSides choice.
      if (BothSidesOption) cylinder.Height1 = -height;
      return Result.Success;
    }
  }
}
