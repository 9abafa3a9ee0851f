// Stand-in for the host's point geometry.
using System;
using System.Collections.Generic;

namespace Rhino.Geometry
{
  [Serializable]
  public class Point : GeometryBase
  {
    public Point(Point3d location) { Location = location; }
    public Point3d Location { get; set; }
    public override DocObjects.ObjectType ObjectType => DocObjects.ObjectType.Point;
    public override bool IsValid => base.IsValid && Location.IsValid;
    internal override IEnumerable<Point3d> DefiningPoints() { yield return Location; }
    internal override void ApplyTransform(Transform xform) { Location = xform * Location; }
    internal override GeometryBase DuplicateShallowCopy() { return new Point(Location); }
  }
}
