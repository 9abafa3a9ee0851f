using Rhino;
using Rhino.Geometry;

namespace Commands.Commands.Developer.Bill
{
  // Shared geometry and formatting for the RH-71169 diagnostics.
  internal static class Rh71169
  {
    /// <summary>
    /// Tolerance shared by the diagnostics that use these shapes.
    /// </summary>
    internal const double Tol = 0.001;

    // A w x h rectangle at (x,y), wound counter-clockwise and closed.
    internal static Curve Rect(double x, double y, double w, double h)
    {
      return new PolylineCurve(new[] {
        new Point3d(x,     y,     0), new Point3d(x + w, y,     0),
        new Point3d(x + w, y + h, 0), new Point3d(x,     y + h, 0),
        new Point3d(x,     y,     0) });
    }

    internal static Curve Seg(Point3d a, Point3d b)
    {
      return new LineCurve(a, b);
    }

    // Self-intersecting: passes through its own (5,5).
    internal static Curve Bowtie()
    {
      // Start is also the end.
      return new PolylineCurve(new[] {
        new Point3d(0, 0, 0), new Point3d(10, 10, 0), new Point3d(10, 0, 0),
        new Point3d(0, 10, 0), new Point3d(0, 0, 0) });
    }

    // Formats a jagged int array; an empty inner entry is a legal value.
    internal static string Show(int[][] map)
    {
      if (null == map) return "null";
      return "[" + string.Join(" ", System.Linq.Enumerable.Select(map, e => "[" + string.Join<int>(",", e) + "]")) + "]";
    }
  }
}
