/*
 * Builds a catenary between Point0 and Point1, hanging along Gravity or, when reversed, against
 * it, from one of four inputs: a through point, a length, a parameter or an apex. Each builder
 * calls the matching RhinoCommon catenary function with m_pointCount, then passes the curve
 * through Output. Output turns it into a polyline when smoothing is off and measures its deviation
 * from a denser reference curve. UpdateSettings sets the smoothing and point count that later
 * builds use.
 */
using System.Linq;
using Rhino.Geometry;
using Rhino.Input.Custom;

namespace Commands.Commands.Developer
{
  /// <summary>
  /// The point picker of TestMCatenary: it holds the two ends and the gravity of the catenary and
  /// builds the curve for each of the four modes. A reversed catenary hangs against gravity (an arch).
  /// </summary>
  class GetCatenaryPoint : GetPoint
  {
    int m_mode;
    bool m_smooth = true;
    /// <summary>
    /// Point count passed to the catenary functions; the polyline gets one more point than this, so
    /// 20 gives 21 points and 20 segments.
    /// </summary>
    int m_pointCount = 20;

    public Point3d Point0 { get; set; } = Point3d.Unset;
    public Point3d Point1 { get; set; } = Point3d.Unset;
    public Vector3d Gravity { get; set; } = -Vector3d.ZAxis;

    public void UpdateSettings(int mode, bool smooth, int pointCount)
    {
      m_mode = mode;
      m_smooth = smooth;
      m_pointCount = pointCount;
    }

    /// <summary>
    /// Reversing flips the vertical, so the curve bows away from gravity instead of sagging.
    /// </summary>
    Vector3d Vertical(bool reverse) { return reverse ? -Gravity : Gravity; }

    /// <summary>
    /// The output curve: the smooth catenary, or the polyline through its points. The tolerance is
    /// the largest distance of the output from a catenary built on four times as many points.
    /// </summary>
    Curve Output(NurbsCurve smooth, System.Func<int, NurbsCurve> build, out double tolerance)
    {
      tolerance = 0;
      // A failed build gives a null output with tolerance 0.
      if (smooth == null)
        return null;
      Curve result = smooth;
      if (!m_smooth)
      {
        // Samples at evenly spaced normalized parameters i / m_pointCount; for 20 points these are
        // 0, 0.05, up to 1.
        var points = Enumerable.Range(0, m_pointCount + 1).Select(i => smooth.PointAt(smooth.Domain.ParameterAt(i / (double)m_pointCount)));
        result = new PolylineCurve(points);
      }
      // The reference uses four times the points, 80 for 20, and a null reference leaves the
      // tolerance at 0.
      var reference = build(4 * m_pointCount);
      if (reference != null)
      {
        // Checks 8n + 1 reference points, 161 for 20, and skips any whose closest point on the
        // result is not found.
        for (int i = 0; i <= 8 * m_pointCount; i++)
        {
          var p = reference.PointAt(reference.Domain.ParameterAt(i / (8.0 * m_pointCount)));
          if (result.ClosestPoint(p, out double t))
            tolerance = System.Math.Max(tolerance, p.DistanceTo(result.PointAt(t)));
        }
      }
      return result;
    }

    public Curve CatenaryFromPoints(Point3d point, bool reverse, out double length, out double parameter, out Point3d apex, out double tolerance)
    {
      var v = Vertical(reverse);
      var curve = Curve.CreateCatenaryCurveThroughPoint(Point0, Point1, v, point, true, m_pointCount, out apex, out parameter, out length, out _);
      // The lambda rebuilds the same catenary with only the point count changed and discards its
      // outputs.
      return Output(curve, n => Curve.CreateCatenaryCurveThroughPoint(Point0, Point1, v, point, true, n, out _, out _, out _, out _), out tolerance);
    }

    public Curve CatenaryFromLength(double length, bool reverse, out double parameter, out Point3d apex, out double tolerance)
    {
      var v = Vertical(reverse);
      var curve = Curve.CreateCatenaryCurveFromLength(Point0, Point1, v, length, true, m_pointCount, out apex, out parameter, out _, out _);
      return Output(curve, n => Curve.CreateCatenaryCurveFromLength(Point0, Point1, v, length, true, n, out _, out _, out _, out _), out tolerance);
    }

    public Curve CatenaryFromParameter(double parameter, bool reverse, out double length, out Point3d apex, out double tolerance)
    {
      var v = Vertical(reverse);
      var curve = Curve.CreateCatenaryCurveFromParameter(Point0, Point1, v, parameter, true, m_pointCount, out apex, out _, out length, out _);
      return Output(curve, n => Curve.CreateCatenaryCurveFromParameter(Point0, Point1, v, parameter, true, n, out _, out _, out _, out _), out tolerance);
    }

    public Curve CatenaryFromApex(Point3d point, bool reverse, out double length, out double parameter, out Point3d apex, out double tolerance)
    {
      var v = Vertical(reverse);
      var curve = Curve.CreateCatenaryCurveFromApex(Point0, Point1, v, point, true, m_pointCount, out apex, out parameter, out length, out _);
      return Output(curve, n => Curve.CreateCatenaryCurveFromApex(Point0, Point1, v, point, true, n, out _, out _, out _, out _), out tolerance);
    }
  }
}
