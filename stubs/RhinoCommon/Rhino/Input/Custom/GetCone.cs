// Stand-in for the host's cone getter: base point, radius, then height (the apex above the base).
using Rhino.Commands;
using Rhino.Geometry;

namespace Rhino.Input.Custom
{
  public class GetCone
  {
    public ConeConstraint ConeConstraint { get; set; } = ConeConstraint.None;
    public double DefaultSize { get; set; } = 1.0;
    public bool InDiameterMode { get; set; }
    public double BaseAngleDegrees { get; set; } = 60.0;
    public double ApexAngleDegrees { get; set; } = 60.0;
    public bool AllowInputAngle { get; set; }
    public bool Cap { get; set; } = true;
    public double Height { get; set; } = 1.0;
    public int VerticalDirectionMinimumCount { get; set; } = 1;
    public int AroundDirectionMinimumCount { get; set; } = 3;

    public Result GetMesh(ref int verticalFaceCount, ref int aroundFaceCount, ref int capStyle, out Cone cone)
    {
      cone = Cone.Unset;
      var rc = PrimitiveInput.GetPoint("Base of cone", ref verticalFaceCount, VerticalDirectionMinimumCount, ref aroundFaceCount, AroundDirectionMinimumCount, ref capStyle, true, out var basePoint);
      if (rc != Result.Success) return rc;
      rc = PrimitiveInput.GetSize(InDiameterMode ? "Diameter" : "Radius", InDiameterMode ? 2 * DefaultSize : DefaultSize, out double size);
      if (rc != Result.Success) return rc;
      double radius = InDiameterMode ? size / 2 : size;
      rc = PrimitiveInput.GetSize("End of cone", Height, out double height);
      if (rc != Result.Success) return rc;
      DefaultSize = radius; Height = height;
      // The cone's plane has the apex at its origin and the base Height along its Z axis.
      var apex = basePoint + Vector3d.ZAxis * height;
      var plane = new Plane(apex, -Vector3d.ZAxis);
      cone = new Cone(plane, height, radius);
      return Result.Success;
    }
  }
}
