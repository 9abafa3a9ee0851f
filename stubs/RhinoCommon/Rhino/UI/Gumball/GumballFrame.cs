// Stand-in for the host's gumball frame: its plane and scale grip distances.
using Rhino.Geometry;

namespace Rhino.UI.Gumball
{
  public struct GumballFrame
  {
    public Plane Plane { get; set; }
    public Vector3d ScaleGripDistance { get; set; }
  }
}
