// Stand-in for the host's planar Boolean operations on coplanar planar faces (polygon clipping).
using System.Collections.Generic;
using System.Linq;
using Clipper2Lib;

namespace Rhino.Geometry
{
  public partial class Brep
  {
    /// <summary>The union of the planar faces, as one face per outline; null when the breps are not planar in the plane or the result has holes.</summary>
    public static Brep[] CreatePlanarUnion(IEnumerable<Brep> breps, Plane plane, double tolerance)
    {
      var paths = new PathsD();
      foreach (var b in breps ?? Enumerable.Empty<Brep>())
      {
        var p = FacePaths(b, plane, tolerance);
        if (p == null) return null;
        paths.AddRange(p);
      }
      return paths.Count == 0 ? null : FromPaths(Clipper.Union(paths, new PathsD(), FillRule.NonZero, Precision(tolerance)), plane);
    }

    /// <summary>The overlap of two planar breps in the plane; null when they do not overlap or are not planar in the plane.</summary>
    public static Brep[] CreatePlanarIntersection(Brep brep0, Brep brep1, Plane plane, double tolerance)
    {
      var a = FacePaths(brep0, plane, tolerance); var b = FacePaths(brep1, plane, tolerance);
      if (a == null || b == null) return null;
      return FromPaths(Clipper.Intersect(a, b, FillRule.NonZero, Precision(tolerance)), plane);
    }

    /// <summary>The first planar brep with the second cut away; null when nothing is left, the result has holes, or they are not planar in the plane.</summary>
    public static Brep[] CreatePlanarDifference(Brep brep0, Brep brep1, Plane plane, double tolerance)
    {
      var a = FacePaths(brep0, plane, tolerance); var b = FacePaths(brep1, plane, tolerance);
      if (a == null || b == null) return null;
      return FromPaths(Clipper.Difference(a, b, FillRule.NonZero, Precision(tolerance)), plane);
    }

    static int Precision(double tolerance)
    {
      int digits = tolerance > 0 ? (int)System.Math.Ceiling(-System.Math.Log10(tolerance)) + 1 : 8;
      return System.Math.Max(0, System.Math.Min(8, digits));
    }

    // The faces' polygons in plane coordinates, or null when a corner is off the plane.
    static PathsD FacePaths(Brep brep, Plane plane, double tolerance)
    {
      if (brep == null) return null;
      var paths = new PathsD();
      foreach (var face in brep.m_faces)
      {
        var path = new PathD();
        foreach (var q in face)
        {
          if (System.Math.Abs(plane.DistanceTo(q)) > System.Math.Max(tolerance, RhinoMath.SqrtEpsilon) * 10) return null;
          plane.ClosestParameter(q, out double x, out double y);
          path.Add(new PointD(x, y));
        }
        if (Clipper.Area(path) < 0) path.Reverse();
        paths.Add(path);
      }
      return paths;
    }

    // One brep per outline; faces here cannot hold holes, so a result with a hole gives null.
    static Brep[] FromPaths(PathsD result, Plane plane)
    {
      if (result == null || result.Count == 0) return null;
      if (result.Any(p => Clipper.Area(p) < 0)) return null;
      return result.Where(p => p.Count >= 3).Select(p => new Brep(new[] { p.Select(q => plane.PointAt(q.x, q.y)) })).ToArray();
    }
  }
}
