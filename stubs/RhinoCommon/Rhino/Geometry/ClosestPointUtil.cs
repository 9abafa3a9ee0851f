// Shared code of the geometry stand-ins: closest points on triangles (used by meshes and breps).
namespace Rhino.Geometry
{
  internal static class ClosestPointUtil
  {
    /// <summary>The point of triangle abc closest to p, with its barycentric weights (Ericson's method).</summary>
    internal static Point3d OnTriangle(Point3d p, Point3d a, Point3d b, Point3d c, out double wa, out double wb, out double wc)
    {
      var ab = b - a; var ac = c - a; var ap = p - a;
      double d1 = ab * ap, d2 = ac * ap;
      if (d1 <= 0 && d2 <= 0) { wa = 1; wb = 0; wc = 0; return a; }
      var bp = p - b; double d3 = ab * bp, d4 = ac * bp;
      if (d3 >= 0 && d4 <= d3) { wa = 0; wb = 1; wc = 0; return b; }
      double vc = d1 * d4 - d3 * d2;
      if (vc <= 0 && d1 >= 0 && d3 <= 0) { double v = d1 / (d1 - d3); wa = 1 - v; wb = v; wc = 0; return a + ab * v; }
      var cp = p - c; double d5 = ab * cp, d6 = ac * cp;
      if (d6 >= 0 && d5 <= d6) { wa = 0; wb = 0; wc = 1; return c; }
      double vb = d5 * d2 - d1 * d6;
      if (vb <= 0 && d2 >= 0 && d6 <= 0) { double w = d2 / (d2 - d6); wa = 1 - w; wb = 0; wc = w; return a + ac * w; }
      double va = d3 * d6 - d5 * d4;
      if (va <= 0 && (d4 - d3) >= 0 && (d5 - d6) >= 0) { double w = (d4 - d3) / ((d4 - d3) + (d5 - d6)); wa = 0; wb = 1 - w; wc = w; return b + (c - b) * w; }
      double denom = 1.0 / (va + vb + vc);
      double v2 = vb * denom, w2 = vc * denom;
      wa = 1 - v2 - w2; wb = v2; wc = w2;
      return a + ab * v2 + ac * w2;
    }
  }
}
