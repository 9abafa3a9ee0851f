// Stand-in for the host's choice of where subdivision components are placed: on the control net or on the limit surface.
namespace Rhino.Geometry
{
  public enum SubDComponentLocation : byte { Unset = 0, ControlNet = 1, Surface = 2 }
}
