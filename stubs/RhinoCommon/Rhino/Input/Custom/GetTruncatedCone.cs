// Stand-in for the host's truncated cone getter: base point, base radius, height, top radius; gives the mesh.
using Rhino.Commands;
using Rhino.Geometry;

namespace Rhino.Input.Custom
{
  public class GetTruncatedCone
  {
    /// <summary>
    /// Not read here: the axis always runs along world Z through the base point, whereas
    /// RhinoCommon uses this constraint to orient the cone.
    /// </summary>
    public CylinderConstraint CylinderConstraint { get; set; } = CylinderConstraint.None;
    public double DefaultSize { get; set; } = 1.0;
    public double SecondRadius { get; set; } = 1.0;
    public bool InDiameterMode { get; set; }
    public bool Cap { get; set; } = true;
    public double Height { get; set; } = 1.0;
    public int VerticalDirectionMinimumCount { get; set; } = 1;
    public int AroundDirectionMinimumCount { get; set; } = 3;

    public Result GetMesh(ref int verticalFaceCount, ref int aroundFaceCount, ref int capStyle, out Mesh mesh)
    {
      mesh = null;
      var rc = PrimitiveInput.GetPoint("Center of base", ref verticalFaceCount, VerticalDirectionMinimumCount, ref aroundFaceCount, AroundDirectionMinimumCount, ref capStyle, true, out var basePoint);
      if (rc != Result.Success) return rc;
      double f = InDiameterMode ? 2 : 1;
      rc = PrimitiveInput.GetSize(InDiameterMode ? "Base diameter" : "Base radius", f * DefaultSize, out double r0);
      if (rc != Result.Success) return rc;
      rc = PrimitiveInput.GetSize("End of truncated cone", Height, out double height);
      if (rc != Result.Success) return rc;
      rc = PrimitiveInput.GetSize(InDiameterMode ? "Top diameter" : "Top radius", f * SecondRadius, out double r1);
      if (rc != Result.Success) return rc;
      DefaultSize = r0 / f; SecondRadius = r1 / f; Height = height;
      var profile = new System.Collections.Generic.List<Point2d>();
      for (int j = 0; j <= verticalFaceCount; j++)
        profile.Add(new Point2d(DefaultSize + (SecondRadius - DefaultSize) * j / verticalFaceCount, height * j / verticalFaceCount));
      mesh = Mesh.CreateRevolved(PrimitiveInput.VerticalPlane(basePoint), profile, aroundFaceCount, Cap, Cap, capStyle == 4);
      return mesh == null ? Result.Failure : Result.Success;
    }
  }
}
