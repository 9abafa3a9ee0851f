// Stand-in for the host's surface curvature at a point, from the first and second fundamental forms.
using System;

namespace Rhino.Geometry
{
  public class SurfaceCurvature
  {
    readonly double[] m_kappa = new double[2];
    readonly Vector3d[] m_direction = new Vector3d[2];

    internal SurfaceCurvature(double u, double v, Point3d point, Vector3d su, Vector3d sv, Vector3d suu, Vector3d suv, Vector3d svv)
    {
      UV = new Point2d(u, v);
      Point = point;
      var n = Vector3d.CrossProduct(su, sv);
      n.Unitize();
      Normal = n;
      double E = su * su, F = su * sv, G = sv * sv;
      double L = suu * n, M = suv * n, N = svv * n;
      double det = E * G - F * F;
      Gaussian = (L * N - M * M) / det;
      Mean = (E * N - 2 * F * M + G * L) / (2 * det);
      double root = Math.Sqrt(Math.Max(0, Mean * Mean - Gaussian));
      m_kappa[0] = Mean + root;
      m_kappa[1] = Mean - root;
      for (int i = 0; i < 2; i++)
      {
        // (L - k E) a + (M - k F) b = 0 gives the principal direction a su + b sv
        double a = M - m_kappa[i] * F, b = -(L - m_kappa[i] * E);
        if (Math.Abs(a) + Math.Abs(b) < 1e-14) { a = N - m_kappa[i] * G; b = -(M - m_kappa[i] * F); }
        if (Math.Abs(a) + Math.Abs(b) < 1e-14) { a = i == 0 ? 1 : 0; b = i == 0 ? 0 : 1; }
        var d = su * a + sv * b;
        d.Unitize();
        m_direction[i] = d;
      }
    }

    public Point2d UV { get; }
    public Point3d Point { get; }
    public Vector3d Normal { get; }
    public double Gaussian { get; }
    public double Mean { get; }
    /// <summary>The principal curvatures, largest first.</summary>
    public double Kappa(int direction) { return m_kappa[direction]; }
    public Vector3d Direction(int direction) { return m_direction[direction]; }
    /// <summary>The circle that touches the surface along the principal direction, of radius 1/|kappa|, centred along
    /// the normal; invalid where the curvature is zero.</summary>
    public Circle OsculatingCircle(int direction)
    {
      double k = m_kappa[direction];
      if (Math.Abs(k) < 1e-15) return Circle.Unset;
      var center = Point + Normal * (1.0 / k);
      var plane = new Plane(center, m_direction[direction], Normal);
      return new Circle(plane, 1.0 / Math.Abs(k));
    }
  }
}
