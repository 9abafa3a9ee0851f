// Stand-in for the host's clipping drawing projections.
namespace Rhino.Geometry
{
  public enum ClippingDrawingProjection
  {
    Parallel = 0,
    Perspective = 1,
    Reflected = 2,
    ParallelAndReflected = 3
  }
}
