// Stand-in for the host's gumball: a frame placed from a plane or from geometry.
using System;
using Rhino.Geometry;

namespace Rhino.UI.Gumball
{
  public class GumballObject : IDisposable
  {
    GumballFrame m_frame = new GumballFrame { Plane = Plane.WorldXY, ScaleGripDistance = new Vector3d(1, 1, 1) };

    public GumballObject() { }
    public GumballFrame Frame { get { return m_frame; } set { m_frame = value; } }

    public bool SetFromPlane(Plane plane) { if (!plane.IsValid) return false; m_frame.Plane = plane; return true; }
    /// <summary>Centred on the box, with scale grips at its half sizes.</summary>
    public bool SetFromBoundingBox(BoundingBox boundingBox) { return SetFromBoundingBox(Plane.WorldXY, boundingBox); }
    public bool SetFromBoundingBox(Plane frame, BoundingBox frameBoundingBox)
    {
      if (!frameBoundingBox.IsValid) return false;
      var c = frameBoundingBox.Center;
      var p = frame; p.Origin = frame.PointAt(c.X, c.Y, c.Z);
      m_frame.Plane = p;
      var d = frameBoundingBox.Diagonal;
      m_frame.ScaleGripDistance = new Vector3d(0.5 * d.X, 0.5 * d.Y, 0.5 * d.Z);
      return true;
    }
    public bool SetFromLine(Line line)
    {
      if (!line.IsValid) return false;
      var d = line.Direction;
      var p = new Plane(line.From, d);
      return SetFromBoundingBox(p, line.BoundingBox.IsValid ? new BoundingBox(new[] { Point3d.Origin, new Point3d(0, 0, d.Length) }) : BoundingBox.Unset);
    }
    public bool SetFromCircle(Circle circle)
    {
      if (!circle.IsValid) return false;
      return SetFromBoundingBox(circle.Plane, new BoundingBox(-circle.Radius, -circle.Radius, 0, circle.Radius, circle.Radius, 0));
    }
    public bool SetFromCurve(Curve curve)
    {
      if (curve == null) return false;
      if (curve.TryGetPlane(out Plane plane)) { var bb = curve.GetBoundingBox(plane); return SetFromBoundingBox(plane, bb); }
      return SetFromBoundingBox(curve.GetBoundingBox(true));
    }
    public bool SetFromLight(Light light)
    {
      if (light == null) return false;
      var d = light.Direction;
      var p = d.IsZero ? new Plane(light.Location, Vector3d.ZAxis) : new Plane(light.Location, -d);
      return SetFromPlane(p);
    }
    public bool SetFromHatch(Hatch hatch) { if (hatch == null) return false; return SetFromBoundingBox(hatch.Plane, hatch.GetBoundingBox(hatch.Plane)); }
    public bool SetFromExtrusion(Extrusion extrusion) { if (extrusion == null) return false; return SetFromBoundingBox(extrusion.GetBoundingBox(true)); }
    public void Dispose() { }
  }
}
