// Stand-in for the host's end caps of a pipe.
namespace Rhino.Geometry
{
  public enum PipeCapMode
  {
    None = 0, Flat = 1, Round = 2
  }
}
