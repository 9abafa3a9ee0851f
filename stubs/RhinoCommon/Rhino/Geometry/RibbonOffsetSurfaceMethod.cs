// Stand-in for the host's choice of how a ribbon offset builds its ribbon surfaces.
namespace Rhino.Geometry
{
  public enum RibbonOffsetSurfaceMethod
  {
    /// <summary>Ruled surfaces swept between the curve and its offset along the cross sections.</summary>
    V7Legacy = 0,
  }
}
