// Stand-in for the host's surface to subdivision fitting methods.
namespace Rhino.Geometry
{
  public enum SubDFromSurfaceMethods
  {
    Unset = 0,
    SubDFriendlyFit = 1,
    FromNurbsControlNet = 2
  }
}
