// Stand-in for the host's torus: base plane with major and minor radii.
using System;

namespace Rhino.Geometry
{
  [Serializable]
  public struct Torus
  {
    public Torus(Plane basePlane, double majorRadius, double minorRadius) { Plane = basePlane; MajorRadius = majorRadius; MinorRadius = minorRadius; }
    public static Torus Unset => new Torus(Plane.Unset, RhinoMath.UnsetValue, RhinoMath.UnsetValue);
    public Plane Plane { get; set; }
    public double MajorRadius { get; set; }
    public double MinorRadius { get; set; }
    public bool IsValid => Plane.IsValid && MajorRadius > 0 && MinorRadius > 0;
    /// <summary>Free-form breps are not modelled: null.</summary>
    public Brep ToBrep() { return null; }
    public RevSurface ToRevSurface()
    {
      var p = Plane;
      var section = new Plane(p.Origin + p.XAxis * MajorRadius, p.XAxis, p.ZAxis);
      return RevSurface.Create(new ArcCurve(new Circle(section, MinorRadius)), new Line(p.Origin, p.Origin + p.ZAxis), 0, 2 * Math.PI);
    }
  }
}
