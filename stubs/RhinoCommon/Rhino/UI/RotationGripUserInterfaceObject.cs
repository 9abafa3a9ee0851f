// Stand-in for the host's rotation grip: a grip at a plane's origin that turns about the plane's normal, with its circle's radius in pixels.
using Rhino.Geometry;

namespace Rhino.UI
{
  public class RotationGripUserInterfaceObject : GripUserInterfaceObject
  {
    public RotationGripUserInterfaceObject(Plane plane, double radius) : base(plane.Origin) { Plane = plane; Radius = radius; }
    /// <summary>The plane the grip turns in; its origin is the centre.</summary>
    public Plane Plane { get; set; }
    /// <summary>The rotation circle's radius in logical pixels.</summary>
    public double Radius { get; set; }
    /// <summary>The turn of the grip's shape, in radians.</summary>
    public float GripShapeRotationRadians { get; set; }
  }
}
