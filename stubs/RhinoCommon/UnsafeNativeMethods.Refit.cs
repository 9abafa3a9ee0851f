// Stand-in for the host's native surface refitting calls (RefitTrim, SplitRefitSurface,
// FitCurveToSurface): the work is done by Rhino.Geometry.RefitTools; a "pointer" is a handle to the
// managed object, and a returned curve is a new handle the caller reads back and frees.
using System;
using System.Linq;
using System.Runtime.InteropServices;
using Rhino.Geometry;
using Rhino.Runtime.InteropWrappers;

internal static partial class UnsafeNativeMethods
{
  static T RefitTarget<T>(IntPtr pointer) where T : class { return pointer == IntPtr.Zero ? null : GCHandle.FromIntPtr(pointer).Target as T; }
  static IntPtr RefitHandle(object value) { return value == null ? IntPtr.Zero : GCHandle.ToIntPtr(GCHandle.Alloc(value)); }
  static double[] RefitKnots(IntPtr pKnots) { return SimpleArrayDouble.FromPointer(pKnots)?.ToArray() ?? new double[0]; }

  /// <summary>The direction (0 u, 1 v) the edge runs across the face's surface; -1 when it does not cross it from side to side.</summary>
  internal static int RHC_RhinoRefitTrimFlowDirection(IntPtr pConstBrepFace, IntPtr pConstBrepEdge, double tolerance)
  {
    var face = RefitTarget<BrepFace>(pConstBrepFace);
    var edge = RefitTarget<Curve>(pConstBrepEdge);
    if (face == null || edge == null) return -1;
    var surface = face.UnderlyingSurface();
    return RefitTools.TraverseDirection(RefitTools.Project(edge, surface, Vector3d.Zero, tolerance), surface, tolerance);
  }

  /// <summary>Whether the curve, projected (or pulled when the direction is zero), crosses the face's surface in u or v; isTransposed tells v.</summary>
  internal static bool RHC_RhIsRefitTrimValid(IntPtr pConstBrepFace, IntPtr pConstCurve, Vector3d projectionDirection, double tolerance, bool bSomething,
    Point3d point, IntPtr pArg1, IntPtr pArg2, ref bool isTransposed, ref bool forceProceed)
  {
    var face = RefitTarget<Surface>(pConstBrepFace);
    var curve = RefitTarget<Curve>(pConstCurve);
    if (face == null || curve == null) return false;
    var surface = face is BrepFace f ? f.UnderlyingSurface() : face;
    int dir = RefitTools.TraverseDirection(RefitTools.Project(curve, surface, projectionDirection, tolerance), surface, tolerance);
    if (dir >= 0) isTransposed = dir == 1;
    return dir >= 0;
  }

  /// <summary>The curve projected (or pulled) onto the surface, the part that lands on it; zero when nothing does.</summary>
  internal static IntPtr RHC_RhProjectOrPullCurveToSurface(IntPtr pConstCurve, IntPtr pConstSurface, Vector3d projectionDirection, double tolerance)
  {
    var curve = RefitTarget<Curve>(pConstCurve);
    var surface = RefitTarget<Surface>(pConstSurface);
    if (curve == null || surface == null) return IntPtr.Zero;
    var points = RefitTools.Project(curve, surface, projectionDirection, tolerance).Where(s => s.Inside).Select(s => s.OnSurface).ToList();
    return points.Count < 2 ? IntPtr.Zero : RefitHandle(new PolylineCurve(points));
  }

  /// <summary>The largest distance from the curve to the trim curve; the line it is measured along.</summary>
  internal static void RHC_RhinoRefitCrvCalculateMaxDeviation(IntPtr pConstTrimCurve, IntPtr pConstCurve, double tolerance, ref Line deviation)
  {
    var trim = RefitTarget<Curve>(pConstTrimCurve);
    var curve = RefitTarget<Curve>(pConstCurve);
    deviation = Line.Unset;
    if (trim == null || curve == null) return;
    RefitTools.MaxDeviation(trim, curve, out deviation);
  }

  internal static bool ON_Curve_GetNormalizedArcLengthPoint(IntPtr pConstCurve, double s, ref double t, double fractionalTolerance, Interval subdomain, bool bSubdomain)
  {
    var curve = RefitTarget<Curve>(pConstCurve);
    if (curve == null || !curve.NormalizedLengthParameter(s, out double parameter)) return false;
    t = parameter;
    return true;
  }

  /// <summary>
  /// Splits the surface along the projected (or pulled) curve and fits both sides: each side is one
  /// surface, or its Bezier pieces; the edge curves are the fitted curve (or its pieces). The degree
  /// used, 0 when the curve does not cross the surface.
  /// </summary>
  internal static int RHC_RhinoSplitRefitSurface(IntPtr pConstSurface, IntPtr pConstCurve, Vector3d projectionDirection, bool meetCurve, IntPtr pConstKnots, double tolerance, bool bezier,
    IntPtr pLowerSurfaces, IntPtr pUpperSurfaces, IntPtr pEdgeCurves, ref IntPtr pTrimCurve, ref IntPtr pSplitCurve, ref double fit)
  {
    var surface = RefitTarget<Surface>(pConstSurface);
    var curve = RefitTarget<Curve>(pConstCurve);
    if (surface == null || curve == null) return 0;
    var result = RefitTools.FitAcross(surface, curve, projectionDirection, meetCurve, RefitKnots(pConstKnots), tolerance, true);
    if (result.Direction < 0) return 0;
    var lower = SimpleArraySurfacePointer.FromPointer(pLowerSurfaces);
    var upper = SimpleArraySurfacePointer.FromPointer(pUpperSurfaces);
    var edges = SimpleArrayCurvePointer.FromPointer(pEdgeCurves);
    lower?.m_items.AddRange(bezier ? RefitTools.BezierPieces(result.Lower, result.Direction) : new[] { result.Lower }.ToList());
    upper?.m_items.AddRange(bezier ? RefitTools.BezierPieces(result.Upper, result.Direction) : new[] { result.Upper }.ToList());
    edges?.m_items.AddRange(bezier ? RefitTools.BezierPieces(result.Edge) : new[] { (Curve)result.Edge }.ToList());
    pTrimCurve = RefitHandle(result.Trim);
    pSplitCurve = RefitHandle(result.Edge);
    fit = result.Fit;
    return result.Degree;
  }

  /// <summary>The curve fitted onto the surface on the surface's knots along it and the added ones (Bezier pieces when asked); the degree, 0 when the curve does not cross the surface.</summary>
  internal static int RHC_RhFitCurveToSurface2(IntPtr pConstSurface, IntPtr pConstCurve, Vector3d projectionDirection, IntPtr pConstKnots, double tolerance, bool bezier,
    IntPtr pCurves, ref double fit, ref IntPtr pTrimCurve, ref IntPtr pSplitCurve)
  {
    var surface = RefitTarget<Surface>(pConstSurface);
    var curve = RefitTarget<Curve>(pConstCurve);
    if (surface == null || curve == null) return 0;
    var result = RefitTools.FitAcross(surface, curve, projectionDirection, false, RefitKnots(pConstKnots), tolerance, false);
    if (result.Direction < 0) return 0;
    SimpleArrayCurvePointer.FromPointer(pCurves)?.m_items.AddRange(bezier ? RefitTools.BezierPieces(result.Edge) : new[] { (Curve)result.Edge }.ToList());
    pTrimCurve = RefitHandle(result.Trim);
    pSplitCurve = RefitHandle(result.Edge);
    fit = result.Fit;
    return result.Degree;
  }

  /// <summary>The face's surface refit to the trimmed edge (Bezier pieces when asked); the number of surfaces, 0 on failure.</summary>
  internal static int RhFitTrimSurface(IntPtr pConstBrepFace, IntPtr pConstBrepEdge, IntPtr pConstKnots, double tolerance, bool bezier, IntPtr pSurfaces, ref double toleranceOut)
  {
    var face = RefitTarget<BrepFace>(pConstBrepFace);
    var edge = RefitTarget<BrepEdge>(pConstBrepEdge);
    if (face == null || edge == null) return 0;
    var deviation = Line.Unset;
    var failure = RefitTrimFailure.None;
    var refit = RefitTools.RefitTrim(face, edge, RefitKnots(pConstKnots), 0, tolerance, ref deviation, ref failure, out int direction);
    if (refit == null) return 0;
    var surfaces = bezier ? RefitTools.BezierPieces(refit, direction) : new[] { refit }.ToList();
    SimpleArraySurfacePointer.FromPointer(pSurfaces)?.m_items.AddRange(surfaces);
    toleranceOut = deviation.IsValid ? deviation.Length : 0;
    return surfaces.Count;
  }

  /// <summary>The curve fitted onto the surface (see RHC_RhFitCurveToSurface2); the number of curves, 0 on failure.</summary>
  internal static int RhFitCurveToSurface(IntPtr pConstSurface, IntPtr pConstCurve, Vector3d projectionDirection, IntPtr pConstKnots, double tolerance, bool extend, IntPtr pCurves, ref double toleranceOut)
  {
    double fit = double.NaN;
    IntPtr trim = IntPtr.Zero, split = IntPtr.Zero;
    var curves = SimpleArrayCurvePointer.FromPointer(pCurves);
    int before = curves?.Count ?? 0;
    if (RHC_RhFitCurveToSurface2(pConstSurface, pConstCurve, projectionDirection, pConstKnots, tolerance, false, pCurves, ref fit, ref trim, ref split) == 0) return 0;
    Rhino.Runtime.Interop.CreateFromNativePointer(trim);
    Rhino.Runtime.Interop.CreateFromNativePointer(split);
    toleranceOut = double.IsNaN(fit) ? 0 : fit;
    return (curves?.Count ?? 0) - before;
  }
}
