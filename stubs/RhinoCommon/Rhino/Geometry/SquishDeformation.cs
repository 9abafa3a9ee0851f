// Stand-in for the host's squish deformation limits: free, mostly or only stretching, mostly or only compressing, or custom weights.
namespace Rhino.Geometry
{
  public enum SquishDeformation { Free = 0, StretchMostly = 1, StretchOnly = 2, CompressMostly = 3, CompressOnly = 4, Custom = 5 }
}
