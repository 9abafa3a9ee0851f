// Stand-in for the host's native mesh helpers (convex hulls, planar meshing, vertex gradients,
// integral curves); a returned "pointer" is a handle to the managed result.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.InteropServices;
using Rhino.Geometry;

internal static partial class UnsafeNativeMethods
{
  [UnmanagedFunctionPointer(CallingConvention.Cdecl)]
  delegate int CancelCallback(long id);

  /// <summary>Calls a function pointer made from a managed delegate (under Mono the pointer gives back the delegate itself, of the caller's own type); ref arguments are written back into args.</summary>
  static object Call(IntPtr function, Type delegateType, object[] args)
  {
    return Marshal.GetDelegateForFunctionPointer(function, delegateType).DynamicInvoke(args);
  }

  static IntPtr Handle(object value) { return value == null ? IntPtr.Zero : GCHandle.ToIntPtr(GCHandle.Alloc(value)); }

  /// <summary>
  /// The convex hull of the points as a mesh: welded (shared corners) or with each face on its own
  /// corners. facetIndices gets the input indices of each hull face's corners, facetCounts the number
  /// of corners of each face. The callback is asked once before the work; a non-zero answer cancels
  /// with error code -6. Fewer than four points off one plane give error code -1.
  /// </summary>
  internal static IntPtr RHC_ConvexHull3dMesh_R900(Point3d[] points, int count, double tolerance, double angleTolerance,
    IntPtr facetIndices, IntPtr facetCounts, ref int errorCode, bool weld, IntPtr cancelCallback, long id)
  {
    errorCode = 0;
    if (cancelCallback != IntPtr.Zero && (int)Call(cancelCallback, typeof(CancelCallback), new object[] { id }) != 0)
    {
      errorCode = -6;
      return IntPtr.Zero;
    }
    var hull = Mesh.CreateConvexHull3D(points.Take(count), out int[][] facets, tolerance, angleTolerance);
    if (hull == null)
    {
      errorCode = -1;
      return IntPtr.Zero;
    }
    var indices = Rhino.Runtime.InteropWrappers.SimpleArrayInt.FromPointer(facetIndices);
    var counts = Rhino.Runtime.InteropWrappers.SimpleArrayInt.FromPointer(facetCounts);
    foreach (var f in facets)
    {
      indices?.m_items.AddRange(f);
      counts?.m_items.Add(f.Length);
    }
    if (!weld)
    {
      var apart = new Mesh();
      foreach (var face in hull.Faces)
      {
        int a = apart.Vertices.Add(hull.Vertices[face.A]);
        int b = apart.Vertices.Add(hull.Vertices[face.B]);
        int c = apart.Vertices.Add(hull.Vertices[face.C]);
        if (face.IsQuad) apart.Faces.AddFace(a, b, c, apart.Vertices.Add(hull.Vertices[face.D]));
        else apart.Faces.AddFace(a, b, c);
      }
      apart.Normals.ComputeNormals();
      hull = apart;
    }
    return Handle(hull);
  }

  /// <summary>A planar mesh of the points inside the closed outline given by its edges.</summary>
  internal static IntPtr RHC_Mesh2dPointsAndEdges_R8SR11(Point2d[] points, int count, Rhino.IndexPair[] edges, int edgeCount,
    bool delaunay, bool merge, double tolerance)
  {
    var outline = (edges ?? new Rhino.IndexPair[0]).Take(edgeCount).ToArray();
    return Handle(Mesh.TriangulatePlanar(points, count, outline, null, outline.Length > 0, tolerance));
  }

  /// <summary>A planar mesh of the points; each edge is labelled 1 (outline), 2 (hole side) or 3 (hard edge).</summary>
  internal static IntPtr RHC_GH2_Mesh2dPointsAndEdges_V00_R8SR11(Point2d[] points, int count, Rhino.IndexPair[] edges, int edgeCount,
    int[] labels, bool delaunay, bool merge, double tolerance)
  {
    var region = new List<Rhino.IndexPair>();
    var hard = new List<Rhino.IndexPair>();
    bool outline = false;
    for (int i = 0; i < edgeCount && i < edges.Length; i++)
    {
      int label = labels != null && i < labels.Length ? labels[i] : 3;
      if (label == 1) outline = true;
      if (label == 1 || label == 2) region.Add(edges[i]); else hard.Add(edges[i]);
    }
    return Handle(Mesh.TriangulatePlanar(points, count, region, hard, outline, tolerance));
  }

  /// <summary>A planar mesh of the points inside the outline and outside the holes, following the hard edges.</summary>
  internal static IntPtr RHC_GH2_Mesh2dPointsAndEdges_V01_R8SR11(Point2d[] points, int count,
    Rhino.IndexPair[] outline, int outlineCount, Rhino.IndexPair[] holes, int holeCount, Rhino.IndexPair[] hardEdges, int hardCount,
    bool delaunay, bool merge, double tolerance)
  {
    var region = (outline ?? new Rhino.IndexPair[0]).Take(outlineCount).Concat((holes ?? new Rhino.IndexPair[0]).Take(holeCount)).ToList();
    return Handle(Mesh.TriangulatePlanar(points, count, region, (hardEdges ?? new Rhino.IndexPair[0]).Take(hardCount), outlineCount > 0, tolerance));
  }

  /// <summary>
  /// Per-vertex gradients of the scalar values (one per vertex, read from a double array) over the
  /// mesh, where the field is linear on each triangle (quads split on A-C): each vertex gets the
  /// area-weighted mean of the gradients of its faces, written to the point array.
  /// </summary>
  internal static void RHC_MeshAffineVertexGradient_R8SR11(IntPtr pConstMesh, IntPtr pConstValues, IntPtr pGradients)
  {
    var mesh = pConstMesh == IntPtr.Zero ? null : GCHandle.FromIntPtr(pConstMesh).Target as Mesh;
    var values = Rhino.Runtime.InteropWrappers.SimpleArrayDouble.FromPointer(pConstValues)?.m_items;
    var output = Rhino.Runtime.InteropWrappers.SimpleArrayPoint3d.FromPointer(pGradients);
    if (mesh == null || values == null || output == null || values.Count != mesh.Vertices.Count) return;
    var sum = new Vector3d[mesh.Vertices.Count];
    var weight = new double[mesh.Vertices.Count];
    Action<int, int, int> triangle = (a, b, c) =>
    {
      Point3d pa = mesh.Vertices.Point3dAt(a), pb = mesh.Vertices.Point3dAt(b), pc = mesh.Vertices.Point3dAt(c);
      var n = Vector3d.CrossProduct(pb - pa, pc - pa);
      double twiceArea = n.Length;
      if (twiceArea <= Rhino.RhinoMath.ZeroTolerance) return;
      n /= twiceArea;
      // grad f = sum of f_i (n x e_i) / (2 area), e_i the side facing corner i.
      var g = (values[a] * Vector3d.CrossProduct(n, pc - pb) + values[b] * Vector3d.CrossProduct(n, pa - pc) + values[c] * Vector3d.CrossProduct(n, pb - pa)) / twiceArea;
      foreach (var v in new[] { a, b, c }) { sum[v] += g * twiceArea; weight[v] += twiceArea; }
    };
    foreach (var f in mesh.Faces)
    {
      triangle(f.A, f.B, f.C);
      if (f.IsQuad) triangle(f.A, f.C, f.D);
    }
    output.m_items.Clear();
    for (int i = 0; i < sum.Length; i++)
      output.m_items.Add(weight[i] > 0 ? new Point3d(sum[i] / weight[i]) : Point3d.Origin);
  }

  #region point arrays
  internal static IntPtr ON_3dPointArray_New(int capacity) { return Handle(new List<Point3d>(capacity)); }
  internal static void ON_3dPointArray_Append(IntPtr pArray, ref Point3d point) { PointList(pArray)?.Add(point); }
  internal static void ON_3dPointArray_Delete(IntPtr pArray) { if (pArray != IntPtr.Zero) GCHandle.FromIntPtr(pArray).Free(); }
  static List<Point3d> PointList(IntPtr p) { return p == IntPtr.Zero ? null : GCHandle.FromIntPtr(p).Target as List<Point3d>; }

  internal static IntPtr ON_3dPointArrayArray_New(int capacity) { return Handle(new List<Point3d[]>(capacity)); }
  internal static int ON_3dPointArrayArray_Count(IntPtr pArrays) { return PolylineList(pArrays)?.Count ?? 0; }
  internal static int ON_3dPointArrayArray_PointCountAt(IntPtr pArrays, int index) { return PolylineList(pArrays)[index].Length; }
  internal static void ON_3dPointArrayArray_PolylineAt(IntPtr pArrays, int index, Point3d[] points) { PolylineList(pArrays)[index].CopyTo(points, 0); }
  internal static void ON_3dPointArrayArray_DeleteListAndContent(IntPtr pArrays) { if (pArrays != IntPtr.Zero) GCHandle.FromIntPtr(pArrays).Free(); }
  static List<Point3d[]> PolylineList(IntPtr p) { return p == IntPtr.Zero ? null : GCHandle.FromIntPtr(p).Target as List<Point3d[]>; }
  #endregion

  [UnmanagedFunctionPointer(CallingConvention.Cdecl)]
  delegate int VectorField(Point3d i, ref Vector3d o);

  /// <summary>
  /// Traces the integral curve of the vector field (a callback filling the vector at a point; a
  /// non-zero answer stops the curve) from each seed with fourth-order Runge-Kutta steps of the
  /// given length along the field's direction. A curve ends when it is maxLength long, when it
  /// closes (comes back within a step of its seed), or where the field is weaker than minSpeed;
  /// each curve's end kind (0 length, 1 closed, 2 weak field or callback stop) goes to the int
  /// array. The parameter block, field data, turn limit and tolerances are not used here.
  /// </summary>
  internal static void RHC_GH2_IntegralCurves_R8SR11(IntPtr pConstParameters, IntPtr pField, IntPtr pFieldData, int fieldKind, ref int state,
    IntPtr pCurves, IntPtr pSeeds, double stepLength, double minSpeed, double maxLength, int maxTurnDegrees, IntPtr pEndKinds,
    double tolerance, double angleTolerance, bool bothDirections)
  {
    var curves = PolylineList(pCurves);
    var seeds = PointList(pSeeds);
    var ends = Rhino.Runtime.InteropWrappers.SimpleArrayInt.FromPointer(pEndKinds);
    if (curves == null || seeds == null || pField == IntPtr.Zero || stepLength <= 0) return;
    bool stopped = false;
    Func<Point3d, Vector3d?> direction = p =>
    {
      var args = new object[] { p, Vector3d.Zero };
      if ((int)Call(pField, typeof(VectorField), args) != 0) { stopped = true; return null; }
      var v = (Vector3d)args[1];
      double len = v.Length;
      if (len < Math.Max(minSpeed, Rhino.RhinoMath.ZeroTolerance)) return null;
      return v / len;
    };
    foreach (var seed in seeds)
    {
      var points = new List<Point3d> { seed };
      double length = 0;
      int end = 0;
      stopped = false;
      var p = seed;
      while (length < maxLength)
      {
        var k1 = direction(p); if (k1 == null) { end = 2; break; }
        var k2 = direction(p + k1.Value * (stepLength / 2)); if (k2 == null) { end = 2; break; }
        var k3 = direction(p + k2.Value * (stepLength / 2)); if (k3 == null) { end = 2; break; }
        var k4 = direction(p + k3.Value * stepLength); if (k4 == null) { end = 2; break; }
        var step = (k1.Value + 2 * k2.Value + 2 * k3.Value + k4.Value) * (stepLength / 6);
        double h = Math.Min(step.Length, maxLength - length);
        if (h <= Rhino.RhinoMath.ZeroTolerance) break;
        step.Unitize();
        p += step * h;
        length += h;
        if (length > 2 * stepLength && p.DistanceTo(seed) < stepLength)
        {
          points.Add(seed);
          end = 1;
          break;
        }
        points.Add(p);
      }
      if (points.Count > 1) curves.Add(points.ToArray());
      ends?.m_items.Add(end);
    }
    state = stopped ? 1 : 0;
  }
}
