using System.Drawing;

namespace GH_Util
{
  /// <summary>
  /// Cubic bezier segment in single precision: start P0, controls P1 and P2, end P3.
  /// </summary>
  public struct BezierF
  {
    public PointF P0;
    public PointF P1;
    public PointF P2;
    public PointF P3;

    public BezierF(PointF p0, PointF p1, PointF p2, PointF p3)
    {
      P0 = p0; P1 = p1; P2 = p2; P3 = p3;
    }

    /// <summary>The same curve run the other way.</summary>
    public BezierF Reverse()
    {
      return new BezierF(P3, P2, P1, P0);
    }

    /// <summary>Point at parameter t in [0,1].</summary>
    public PointF PointAt(float t)
    {
      float s = 1f - t;
      float a = s * s * s, b = 3f * s * s * t, c = 3f * s * t * t, d = t * t * t;
      return new PointF(a * P0.X + b * P1.X + c * P2.X + d * P3.X, a * P0.Y + b * P1.Y + c * P2.Y + d * P3.Y);
    }
  }
}
