// Stand-in for the host's viewport grip that points along a direction (an arrow grip): a grip with its direction.
using Rhino.Geometry;

namespace Rhino.UI
{
  public class DirectionGripUserInterfaceObject : GripUserInterfaceObject
  {
    public DirectionGripUserInterfaceObject(Point3d location, Vector3d direction) : base(location) { GripDirection = direction; }
    /// <summary>The direction the grip points along.</summary>
    public Vector3d GripDirection { get; set; }
    public GripUserInterfaceObjectShape ArrowShape { get; set; } = GripUserInterfaceObjectShape.Arrow;
    /// <summary>The arrow head's radius in logical pixels.</summary>
    public float ArrowRadius { get; set; } = 4f;
    /// <summary>True when the arrow points one way only.</summary>
    public bool OneWay { get; set; }
  }
}
