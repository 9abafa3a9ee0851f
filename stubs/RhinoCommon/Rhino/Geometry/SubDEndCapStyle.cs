// Stand-in for the host's kinds of end caps of subdivision cylinders.
namespace Rhino.Geometry
{
  public enum SubDEndCapStyle : byte { Unset = 0, None = 1, Triangles = 2, Quads = 3, Ngon = 4 }
}
