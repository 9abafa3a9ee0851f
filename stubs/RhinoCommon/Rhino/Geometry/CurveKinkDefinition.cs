// Stand-in for the host's kink test between two tangents or two curvature vectors (angle and radius-ratio limits).
using System;

namespace Rhino.Geometry
{
  public class CurveKinkDefinition : IDisposable
  {
    /// <param name="kinkAngleDegrees">Tangents or curvature vectors further apart than this angle make a kink.</param>
    /// <param name="minimumRadiusRatio">A smaller-over-larger curvature ratio below this makes a kink.</param>
    public CurveKinkDefinition(double kinkAngleDegrees, double minimumRadiusRatio, bool checkTangency, bool checkCurvature)
    {
      KinkAngleDegrees = kinkAngleDegrees;
      MinimumRadiusRatio = minimumRadiusRatio;
      CheckTangency = checkTangency;
      CheckCurvature = checkCurvature;
    }

    public double KinkAngleDegrees { get; set; }
    public double MinimumRadiusRatio { get; set; }
    public bool CheckTangency { get; set; }
    public bool CheckCurvature { get; set; }
    /// <summary>Curvatures below this are flat.</summary>
    public double CurvatureKinkZeroTolerance { get; set; } = RhinoMath.ZeroTolerance;

    public bool IsTangentKink(Vector3d incoming, Vector3d outgoing)
    {
      if (!CheckTangency || !incoming.IsValid || !outgoing.IsValid || incoming.IsZero || outgoing.IsZero)
        return false;
      return RhinoMath.ToDegrees(Vector3d.VectorAngle(incoming, outgoing)) > KinkAngleDegrees;
    }

    public bool IsCurvatureKink(Vector3d curvatureA, Vector3d curvatureB)
    {
      if (!CheckCurvature || !ComputeCurvatureRadiusRatio(curvatureA, curvatureB, out double ratio, out double angle))
        return false;
      return angle > KinkAngleDegrees || ratio < MinimumRadiusRatio;
    }

    /// <summary>
    /// The smaller-over-larger curvature ratio (1 when both are flat) and the angle in degrees
    /// between the curvature vectors (0 when either is flat); false for unset vectors.
    /// </summary>
    public bool ComputeCurvatureRadiusRatio(Vector3d curvatureA, Vector3d curvatureB, out double radiusRatio, out double angleDegrees)
    {
      radiusRatio = RhinoMath.UnsetValue;
      angleDegrees = RhinoMath.UnsetValue;
      if (!curvatureA.IsValid || !curvatureB.IsValid)
        return false;
      double ka = curvatureA.Length, kb = curvatureB.Length;
      bool flatA = ka <= CurvatureKinkZeroTolerance, flatB = kb <= CurvatureKinkZeroTolerance;
      if (flatA && flatB)
      {
        radiusRatio = 1.0;
        angleDegrees = 0.0;
        return true;
      }
      radiusRatio = flatA || flatB ? 0.0 : Math.Min(ka, kb) / Math.Max(ka, kb);
      angleDegrees = flatA || flatB ? 0.0 : RhinoMath.ToDegrees(Vector3d.VectorAngle(curvatureA, curvatureB));
      return true;
    }

    public void Dispose() { }
  }
}
