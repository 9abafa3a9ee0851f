// Stand-in for the host's edge blend type enumeration.
namespace Rhino.Geometry
{
  public enum BlendType
  {
    Fillet = 0,
    Chamfer = 1,
    Blend = 2,
  }
}
