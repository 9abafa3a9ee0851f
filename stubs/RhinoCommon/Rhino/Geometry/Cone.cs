// Stand-in for the host's cone: apex plane, height and base radius.
using System;

namespace Rhino.Geometry
{
  [Serializable]
  public struct Cone
  {
    public Cone(Plane plane, double height, double radius) { Plane = plane; Height = height; Radius = radius; }
    public static Cone Unset => new Cone(Plane.Unset, RhinoMath.UnsetValue, RhinoMath.UnsetValue);
    /// <summary>The plane whose origin is the apex; the base lies at Height along its Z axis.</summary>
    public Plane Plane { get; set; }
    public double Height { get; set; }
    public double Radius { get; set; }
    public bool IsValid => Plane.IsValid && Height != 0 && Radius > 0;
    public Point3d ApexPoint => Plane.Origin;
    public Point3d BasePoint => Plane.Origin + Plane.ZAxis * Height;
    public Vector3d Axis => Plane.ZAxis;
    public double AngleInRadians() { return Math.Atan(Radius / Math.Abs(Height)); }
    public double AngleInDegrees() { return RhinoMath.ToDegrees(AngleInRadians()); }
    /// <summary>Free-form breps are not modelled: null.</summary>
    public Brep ToBrep(bool capBottom) { return null; }
    public RevSurface ToRevSurface()
    {
      var p = Plane;
      return RevSurface.Create(new Line(p.Origin, p.Origin + p.ZAxis * Height + p.XAxis * Radius), new Line(p.Origin, p.Origin + p.ZAxis), 0, 2 * Math.PI);
    }
  }
}
