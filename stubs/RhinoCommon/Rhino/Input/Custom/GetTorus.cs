// Stand-in for the host's torus getter: center, the radius of the big circle, then the tube's radius
// (or, with FixInnerRadius, the radius of the hole).
using Rhino.Commands;
using Rhino.Geometry;

namespace Rhino.Input.Custom
{
  public class GetTorus
  {
    public double DefaultSize { get; set; } = 1.0;
    public bool InDiameterMode { get; set; }
    public double SecondSize { get; set; } = 1.0;
    public bool InSecondDiameterMode { get; set; }
    public bool FixInnerRadius { get; set; }
    public int VerticalDirectionMinimumCount { get; set; } = 3;
    public int AroundDirectionMinimumCount { get; set; } = 3;

    public Result GetMesh(ref int verticalFaceCount, ref int aroundFaceCount, out Torus torus)
    {
      torus = Torus.Unset;
      int unusedCap = 0;
      var rc = PrimitiveInput.GetPoint("Center of torus", ref verticalFaceCount, VerticalDirectionMinimumCount, ref aroundFaceCount, AroundDirectionMinimumCount, ref unusedCap, false, out var center);
      if (rc != Result.Success) return rc;
      double f1 = InDiameterMode ? 2 : 1, f2 = InSecondDiameterMode ? 2 : 1;
      rc = PrimitiveInput.GetSize(InDiameterMode ? "Diameter" : "Radius", f1 * DefaultSize, out double s1);
      if (rc != Result.Success) return rc;
      rc = PrimitiveInput.GetSize(InSecondDiameterMode ? "Second diameter" : "Second radius", f2 * SecondSize, out double s2);
      if (rc != Result.Success) return rc;
      DefaultSize = s1 / f1; SecondSize = s2 / f2;
      double major = DefaultSize, minor = SecondSize;
      if (FixInnerRadius)
      {
        // The first size is the hole's radius: the tube sits outside it.
        major = DefaultSize + SecondSize;
      }
      torus = new Torus(PrimitiveInput.VerticalPlane(center), major, minor);
      return torus.IsValid ? Result.Success : Result.Failure;
    }
  }
}
