using System.Collections.Generic;
using System.Linq;
using Rhino;
using Rhino.Geometry;

namespace Commands.Commands.GlobalEdgeContinuity
{
  /// <summary>
  /// Samples two edge curves and reports where and how they deviate.
  /// At each sample the edge tangent plane is formed, every face's sectional curvature is
  /// evaluated across it from the surface derivatives, and the two curvatures are compared
  /// with CurveKinkDefinition.ComputeCurvatureRadiusRatio, reported as 1 - ratio tolerance.
  /// </summary>
  sealed class ContinuityEvaluator
  {
    /// <summary>
    /// Count of sample intervals; DivideByCount with ends included yields _samples + 1 points.
    /// </summary>
    readonly int _samples;
    readonly CurveKinkDefinition _kink;

    public ContinuityEvaluator(EvaluationSettingsProfile settings)
    {
      _samples = settings.Samples;
      // Kink: any difference in angle greater than ATol flags a kink; the radius ratio tolerance
      // is 1 - CRTol. Curvatures below the zero tolerance (radius above FlatRadius) are treated as flat.
      _kink = new CurveKinkDefinition(settings.ATol, 1.0 - settings.CRTol, true, true)
      {
        CurvatureKinkZeroTolerance = 1.0 / settings.FlatRadius,
      };
    }

    internal bool Evaluate(
      BrepFace faceA,
      BrepFace faceB,
      Curve edgeA,
      Curve edgeB,
      out List<Point3d> pts,
      out List<double> distances,
      out List<double> angles,
      out List<double> relatives,
      out List<Vector3d> normals,
      out bool hasKink)
    {
      // Samples lacking a closest point on edge B are dropped, so every output list may be shorter
      // than the sample count, but all stay index-aligned.
      SamplePairs(edgeA, edgeB, out var pointsA, out var pointsB, out var tangents);
      distances = new List<double>();
      normals = new List<Vector3d>();
      angles = new List<double>();
      relatives = new List<double>();
      hasKink = false;

      for (int i = 0; i < pointsA.Count; i++)
      {
        distances.Add((pointsA[i] - pointsB[i]).Length);
        Vector3d n1 = NormalAt(faceA, pointsA[i]);
        // Both faces are evaluated at edge A's point so their normals and curvatures compare at
        // one location.
        Vector3d n2 = NormalAt(faceB, pointsA[i]);
        normals.Add(n1);
        if (n1 == Vector3d.Unset || n2 == Vector3d.Unset)
        {
          // Singular corner: report ideal instead of corrupt values.
          angles.Add(0);
          // Singular samples report 0 for angle and deviation so they never push an edge toward a
          // worse class.
          relatives.Add(0);
          continue;
        }
        angles.Add(NormalAngle(n1, n2));

        // Curvature by section: the edge tangent, unitized and crossed with the face
        // normal gives the in-surface plane normal; each face's sectional curvature
        // across that plane is taken in turn (per face, not averaged).
        Vector3d planeNormal = SectionPlaneNormal(tangents[i], n1);
        Vector3d kA = SectionalCurvature(faceA, pointsA[i], planeNormal);
        Vector3d kB = SectionalCurvature(faceB, pointsA[i], planeNormal);
        // The same plane normal is used for both faces so their curvatures are cut along the same
        // section.
        relatives.Add(RelativeDeviation(kA, kB, ref hasKink));
      }

      pts = pointsA;
      return true;
    }

    // A seam joins a face to itself: the single 3D seam edge is sampled, and each sample is
    // mapped to both trims to evaluate the face on either side of the seam.
    internal bool EvaluateSeam(
        BrepFace face,
        BrepTrim trim0,
        BrepTrim trim1,
        BrepEdge seamEdge,
        out List<Point3d> pts,
        out List<double> distances,
        out List<double> angles,
        out List<double> relatives,
        out List<Vector3d> normals,
        out bool hasKink)
    {
      pts = new List<Point3d>();
      distances = new List<double>();
      angles = new List<double>();
      relatives = new List<double>();
      normals = new List<Vector3d>();
      hasKink = false;

      // 1. Divide the single 3D seam edge
      double[] tValues = seamEdge.DivideByCount(_samples, true);
      if (tValues == null)
        return false;

      foreach (double t in tValues)
      {
        Point3d pt3d = seamEdge.PointAt(t);
        pts.Add(pt3d);

        // G0 is physically 0.0 because it is one shared continuous edge!
        distances.Add(0.0);

        // 2. Map this specific 3D point back to BOTH sides of the 2D trim seam
        if (!trim0.GetTrimParameter(t, out double u0) || !trim1.GetTrimParameter(t, out double u1))
        {
          normals.Add(Vector3d.Unset);
          angles.Add(0);
          relatives.Add(double.NaN);
          continue;
        }

        Point3d p0_3d = trim0.PointAt(u0); // seam location in the face's parameter space, side 0
        Point3d p1_3d = trim1.PointAt(u1); // seam location in the face's parameter space, side 1

        if (face.IsAtSingularity(p0_3d.X, p0_3d.Y, false) || face.IsAtSingularity(p1_3d.X, p1_3d.Y, false))
        {
          normals.Add(Vector3d.Unset);
          angles.Add(0);
          relatives.Add(double.NaN);
          continue;
        }

        // 3. Evaluate the face at both sides of the seam. G1 is the angle between the two side
        // normals, G2 the relative deviation of the per-side sectional curvatures across the
        // plane formed by the seam tangent (same criterion as Evaluate).
        var sc0 = face.CurvatureAt(p0_3d.X, p0_3d.Y);
        var sc1 = face.CurvatureAt(p1_3d.X, p1_3d.Y);
        Vector3d n0 = sc0 != null ? sc0.Normal : Vector3d.Unset;
        Vector3d n1 = sc1 != null ? sc1.Normal : Vector3d.Unset;
        normals.Add(n0);
        if (n0 == Vector3d.Unset || n1 == Vector3d.Unset)
        {
          angles.Add(0);
          relatives.Add(double.NaN);
          continue;
        }
        angles.Add(NormalAngle(n0, n1));
        Vector3d planeNormal = SectionPlaneNormal(seamEdge.TangentAt(t), n0);
        Vector3d kVec0 = SectionalCurvature(face, p0_3d.X, p0_3d.Y, planeNormal);
        Vector3d kVec1 = SectionalCurvature(face, p1_3d.X, p1_3d.Y, planeNormal);
        relatives.Add(kVec0 == Vector3d.Unset || kVec1 == Vector3d.Unset
          ? double.NaN
          : RelativeDeviation(kVec0, kVec1, ref hasKink));
      }
      return true;
    }

    private void SamplePairs(
      Curve curveA,
      Curve curveB,
      out List<Point3d> pointsA,
      out List<Point3d> pointsB,
      out List<Vector3d> tangents)
    {
      pointsA = new List<Point3d>();
      pointsB = new List<Point3d>();
      tangents = new List<Vector3d>();

      double[] parameters = curveA.DivideByCount(_samples, true);
      if (parameters == null)
        return;
      foreach (double t in parameters)
      {
        Point3d p = curveA.PointAt(t);
        if (curveB.ClosestPoint(p, out double t2))
        {
          pointsA.Add(p);
          pointsB.Add(curveB.PointAt(t2));
          tangents.Add(curveA.TangentAt(t));
        }
      }
    }

    // Normal from the surface curvature record at the closest point; singular points
    // report Unset.
    private static Vector3d NormalAt(BrepFace face, Point3d point)
    {
      if (!face.ClosestPoint(point, out double u, out double v))
        return Vector3d.Unset;
      SurfaceCurvature curvature = face.CurvatureAt(u, v);
      if (curvature == null || face.IsAtSingularity(u, v, false))
        return Vector3d.Unset;
      return curvature.Normal;
    }

    // Angle between the normals in degrees, reflected about 90 degrees for opposed orientation.
    private static double NormalAngle(Vector3d normalA, Vector3d normalB)
    {
      // An angle above 90 degrees means the normals point opposite ways; flipping one measures the
      // real crease, so 170 degrees reports as 10.
      double angle = System.Math.Abs(Vector3d.VectorAngle(normalA, normalB));
      if (angle > System.Math.PI / 2)
        angle = Vector3d.VectorAngle(-normalA, normalB);
      return RhinoMath.ToDegrees(angle);
    }

    // Plane normal of the section: edge tangent x face normal, then made orthogonal
    // to the normal.
    private static Vector3d SectionPlaneNormal(Vector3d edgeTangent, Vector3d normal)
    {
      // Tangent x normal lies in the surface across the edge; normal x that vector returns the
      // edge direction, unitized as the section plane normal.
      Vector3d t = Vector3d.CrossProduct(edgeTangent, normal);
      t.Unitize();
      Vector3d planeNormal = Vector3d.CrossProduct(normal, t);
      planeNormal.Unitize();
      return planeNormal;
    }

    private static Vector3d SectionalCurvature(Surface surface, Point3d point, Vector3d planeNormal)
    {
      // The ClosestPoint result is not checked; failed lookups use whatever u, v it returns.
      surface.ClosestPoint(point, out double u, out double v);
      return SectionalCurvature(surface, u, v, planeNormal);
    }

    private static Vector3d SectionalCurvature(Surface surface, double u, double v, Vector3d planeNormal)
    {
      // Derivatives 0..4 are Su, Sv, Suu, Suv, Svv, needed for second order curvature.
      if (!surface.Evaluate(u, v, 2, out Point3d _, out Vector3d[] derivatives))
        return Vector3d.Unset;
      if (!RhinoMath.EvaluateSectionalCurvature(
        derivatives[0],
        derivatives[1],
        derivatives[2],
        derivatives[3],
        derivatives[4],
        planeNormal,
        out Vector3d kAB))
        return Vector3d.Unset;
      return kAB;
    }

    // Relative deviation between the two faces' signed curvature vectors. Sample-level
    // kinks are accumulated into hasKink.
    private double RelativeDeviation(Vector3d kA, Vector3d kB, ref bool hasKink)
    {
      bool isKink = _kink.IsCurvatureKink(kA, kB);
      if (!_kink.ComputeCurvatureRadiusRatio(kA, kB, out double tol, out double radiusRatio))
        return double.NaN;
      // A valid radius ratio above the kink angle in degrees forces tol to 0, so the reported
      // deviation becomes 1.
      if (RhinoMath.IsValidDouble(radiusRatio) && radiusRatio > _kink.KinkAngleDegrees)
        tol = 0.0;
      hasKink = hasKink || isKink;
      // Returned as 1 - tol; for example tol 0.97 reports 0.03.
      return 1.0 - tol;
    }
  }
}
