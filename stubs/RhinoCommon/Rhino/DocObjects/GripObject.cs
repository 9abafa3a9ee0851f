// Stand-in for the host's grip (control point) object: a point that belongs to another object.
using System;
using Rhino.Geometry;

namespace Rhino.DocObjects
{
  public class GripObject : RhinoObject
  {
    internal GripObject() { }
    /// <summary>A grip of the object with the id, at the given index of its grip list.</summary>
    internal GripObject(Guid ownerId, int index, Point3d location) { OwnerId = ownerId; Index = index; OriginalLocation = CurrentLocation = location; m_geometry = new Point(location); }
    public Guid OwnerId { get; internal set; }
    /// <summary>The kind of grip (curve control point, mesh vertex...), as the host's grip classes name it.</summary>
    internal Guid ClassId { get; set; }
    public int Index { get; internal set; }
    public Point3d OriginalLocation { get; internal set; }
    public Point3d CurrentLocation { get; set; }
    public bool Moved => CurrentLocation != OriginalLocation;
    public void UndoMove() { CurrentLocation = OriginalLocation; }
    public void Move(Transform xform) { var p = CurrentLocation; p.Transform(xform); CurrentLocation = p; }
    public void Move(Vector3d delta) { CurrentLocation = CurrentLocation + delta; }
    public void Move(Point3d newLocation) { CurrentLocation = newLocation; }
  }
}
