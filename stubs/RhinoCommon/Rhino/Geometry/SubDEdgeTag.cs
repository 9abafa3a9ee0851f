// Stand-in for the host's subdivision edge tags (how the limit surface treats an edge).
namespace Rhino.Geometry
{
  public enum SubDEdgeTag : byte { Unset = 0, Smooth = 1, Crease = 2, SmoothX = 4 }
}
