using Rhino.Geometry;

namespace CurveComponents
{
  /// <summary>
  /// The start-end-direction (SED) arc of the poly-arc construction, as the bi-arc routines use it.
  /// </summary>
  public static class Component_PolyArc
  {
    /// <summary>
    /// The arc that leaves start along direction and ends at end; invalid when the direction lies
    /// along the chord.
    /// </summary>
    public static Arc ARC_SED(Point3d start, Point3d end, Vector3d direction)
    {
      return new Arc(start, direction, end);
    }

    /// <summary>
    /// The SED arc as a curve; where no arc exists (the direction lies along the chord) the
    /// straight segment from start to end, and null when the two points coincide.
    /// </summary>
    public static Curve Curve_SED(Point3d start, Point3d end, Vector3d direction)
    {
      Arc arc = ARC_SED(start, end, direction);
      if (arc.IsValid)
        return new ArcCurve(arc);
      if (start.DistanceTo(end) > Rhino.RhinoMath.ZeroTolerance)
        return new LineCurve(start, end);
      return null;
    }
  }
}
