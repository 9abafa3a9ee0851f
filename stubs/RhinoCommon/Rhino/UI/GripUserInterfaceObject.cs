// Stand-in for the host's viewport grip: a point the user drags; it keeps its location, colours and shape.
using Rhino.Geometry;

namespace Rhino.UI
{
  public class GripUserInterfaceObject : UserInterfaceObject
  {
    Point3d m_location;

    public GripUserInterfaceObject(Point3d location) { GripLocation = location; }

    /// <summary>The grip's model point; the tracking point follows it.</summary>
    public Point3d GripLocation
    {
      get { return m_location; }
      set { m_location = value; TrackingPoint = value.IsValid ? value : (Point3d?)null; }
    }
    public System.Drawing.Color GripColor { get; set; } = System.Drawing.Color.Black;
    public System.Drawing.Color GripFillColor { get; set; } = System.Drawing.Color.White;
    /// <summary>The grip's radius in logical pixels.</summary>
    public float GripRadius { get; set; } = 4f;
    public GripUserInterfaceObjectShape GripShape { get; set; } = GripUserInterfaceObjectShape.Circle;

    /// <summary>Called while the grip is dragged to a new model point; the base moves the grip there.</summary>
    protected virtual void OnDrag(Point3d newLocation, MouseState mouse) { GripLocation = newLocation; }

    Curve m_constraint;
    /// <summary>Keeps the grip on the curve while it is dragged.</summary>
    public bool Constrain(Curve curve) { m_constraint = curve; return curve != null; }
    public bool Constrain(Line line) { return Constrain(new LineCurve(line)); }
    public bool Constrain(Circle circle) { return Constrain(new ArcCurve(circle)); }
    /// <summary>True to show the object-snap cursors while the grip is dragged.</summary>
    public bool OnObjectCursorsEnabled { get; set; } = true;

    /// <summary>Drags the grip to the point (on the constraint curve, when there is one), as a press, a move and a release of the left button over it.</summary>
    public void PerformDrag(Point3d newLocation)
    {
      if (m_constraint != null && m_constraint.ClosestPoint(newLocation, out double t)) newLocation = m_constraint.PointAt(t);
      var state = new MouseState(MouseButton.Left, System.Drawing.Point.Empty, null) { IsOver = true };
      OnMouseDown(state); OnMouseMove(state); OnDrag(newLocation, state); OnMouseUp(state);
    }
  }
}
